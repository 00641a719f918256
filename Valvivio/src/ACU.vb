' Models an access control unit on top of Panel. The ACU-only settings live in a second data row,
' _rowACU, beside the inherited panel row _row, and child collections (doors, readers, inputs,
' auxiliary outputs, IOCB points and rules, IO rules, time-zone status) are built lazily, with
' PanelType deciding which of them exist. Property setters record the previous value in the
' property history, write the row and raise change events. Handlers on this object and on its
' children set _wasModified unless a refresh is running. Save validates, then writes the
' anti-passback settings, panel, children, outbound server packages and a system transaction in
' one database transaction; AcceptChanges and Refresh then bring memory in line, and Delete,
' RejectChanges, Refresh and LoadAll walk the same set of loaded children.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Runtime.Serialization
Imports System.Threading
Imports System.Collections.Specialized
Imports System.Collections.Generic
Imports Valvivio.DAL

''' <summary>
''' Only collections that have already been loaded take part in validate, save, accept, reject and
''' refresh, so a child list that was never read is never written or refreshed.
''' </summary>
<DataContract(Name:="ACU")>
Public Class ACU
    Inherits Panel

#Region " ACU class"
    ''' <summary>
    ''' Holds the ACU-specific columns: the global IO flags, the output IDs, the power-failure
    ''' delay, InputAccessDenied and the anti-passback ID. The panel columns stay in the inherited
    ''' _row. The two rows are saved and accepted by separate calls.
    ''' </summary>
    Private _rowACU As DataRow
    ''' <summary>
    ''' Loaded on the first read of AntiPassbackSettings, or created directly by the new-ACU
    ''' constructor.
    ''' </summary>
    Private _antiPassback As AntiPassback
    ''' <summary>
    ''' Cached outputs resolved from the *_ID columns of _rowACU; Nothing means not resolved yet.
    ''' RejectChanges and RaisePropertyChangedEvents reset all four so the next read looks the
    ''' stored ID up again.
    ''' </summary>
    Private _invalidCredentialOutput As AuxiliaryOutput
    Private _keypadDuressOutput As AuxiliaryOutput
    Private _powerFailureOutput As AuxiliaryOutput
    Private _tamperOutput As AuxiliaryOutput
    ''' <summary>
    ''' Each child collection stays Nothing until its first read, until LoadAll runs, or until the
    ''' new-ACU constructor fills it. Methods that walk the children test these fields rather than
    ''' the properties, so they never force a load.
    ''' </summary>
    Private _auxiliaryOutputs As AuxiliaryOutputList
    Private _doors As DoorList
    Private _inputs As InputList
    Private _iocbInputs As IOCBList
    Private _iocbOutputs As IOCBList
    Private _iocbRules As IOCBRuleList
    Private _ioRules As IORuleList
    Private _readers As ReaderList
    Private _timeZonesStatus As TimeZoneStatusList
    ''' <summary>
    ''' Set by the change handlers and by the new-ACU constructor, and cleared by AcceptChanges and
    ''' RejectChanges. When it is False, both Save overloads do nothing and Validate reports success
    ''' without checking.
    ''' </summary>
    Friend _wasModified As Boolean
    ''' <summary>
    ''' Per-collection lists of child IDs that are handed to each collection's Refresh.
    ''' RefreshChildren fills them when the ACU row was deleted in the database while local edits
    ''' are kept.
    ''' </summary>
    Private _changedGuids As Dictionary(Of String, List(Of Guid))
    ''' <summary>
    ''' Highest row version read from the database for each child collection just before it is
    ''' refreshed, and later passed to that collection's CheckForChanges. The value -1 means it has
    ''' not been read yet.
    ''' </summary>
    Private _maxRowVersions As Dictionary(Of String, Long)
    ''' <summary>
    ''' Door group access level rows that the site returns when this ACU is deleted, kept so that
    ''' AcceptChanges can accept them once the delete has been committed.
    ''' </summary>
    Private _dgalRows As List(Of DataRow)
    ''' <summary>
    ''' Server package rows queued during Save(transaction); they are accepted or rejected together
    ''' with the ACU and then cleared.
    ''' </summary>
    Private _CommsACURows As New List(Of DataRow)
    ''' <summary>
    ''' The deletion record is created by DeleteACU and takes precedence over the record built from
    ''' the property history on save. Each is accepted or rejected once the save outcome is known,
    ''' then reset to Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Validation contexts for the attribute-checked setters. Each constructor builds them once
    ''' with the matching MemberName, and every assignment reuses them.
    ''' </summary>
    Private GlobalIODoorAlarmTrippedValidationContext As Object
    Private GlobalIODoorHeldOpenValidationContext As Object
    Private PowerFailureDelayValidationContext As Object

    ''' <summary>
    ''' Shared event-argument instances, reused for every notification of the same property;
    ''' RaisePropertyChangedEvents raises all of them together.
    ''' </summary>
    Protected Shared ReadOnly AntiPassbackSettingsEventArgs As New PropertyChangedEventArgs("AntiPassbackSettings")
    Protected Shared ReadOnly GlobalIODoorAlarmTrippedEventArgs As New PropertyChangedEventArgs("GlobalIODoorAlarmTripped")
    Protected Shared ReadOnly GlobalIODoorHeldOpenEventArgs As New PropertyChangedEventArgs("GlobalIODoorHeldOpen")
    Protected Shared ReadOnly InvalidCredentialOutputEventArgs As New PropertyChangedEventArgs("InvalidCredentialOutput")
    Protected Shared ReadOnly KeypadDuressOutputEventArgs As New PropertyChangedEventArgs("KeypadDuressOutput")
    Protected Shared ReadOnly PowerFailureDelayEventArgs As New PropertyChangedEventArgs("PowerFailureDelay")
    Protected Shared ReadOnly PowerFailureOutputEventArgs As New PropertyChangedEventArgs("PowerFailureOutput")
    Protected Shared ReadOnly TamperOutputEventArgs As New PropertyChangedEventArgs("TamperOutput")
    Protected Shared ReadOnly InputAccessDeniedEventArgs As New PropertyChangedEventArgs("InputAccessDenied")

#End Region

#Region " ACU Properties"
    Public Property AntiPassbackSettings() As AntiPassback
        Get
            ' Checks the base panel row rather than _rowACU. On the first read it loads the
            ' settings by the anti-passback ID stored in _rowACU and subscribes to them, so that
            ' edits to the settings mark this ACU modified.
            If Me._row.RowState <> DataRowState.Deleted Then
                If Me._antiPassback Is Nothing Then
                    Me._antiPassback = DAL.AntiPassback.GetAntiPassback(CType(Me._rowACU.Item("AntiPassback_ID"), Guid), Me)
                    If Not Me._antiPassback Is Nothing Then AddHandler Me._antiPassback.PropertyChanged, AddressOf PropertyWasChanged
                End If
            End If
            Return Me._antiPassback
        End Get
        Set(ByVal value As AntiPassback)
            ' Stores the object only: AntiPassback_ID in _rowACU is left as it is and no history
            ' entry is recorded, unlike the other setters.
            Me._antiPassback = value
            OnPropertyChanged(AntiPassbackSettingsEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredGlobalIODoorAlarmTripped", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property GlobalIODoorAlarmTripped() As Boolean
        Get
            ' A deleted row yields Nothing, which is False for a Boolean, so a deleted row and a
            ' DBNull column both read as False.
            Return If(Me._rowACU.RowState = DataRowState.Deleted, Nothing, If(IsDBNull(Me._rowACU.Item("GlobalIODoorAlarmTripped")), False, CBool(Me._rowACU.Item("GlobalIODoorAlarmTripped"))))
        End Get
        Set(ByVal value As Boolean)
            ' ValidateProperty throws before anything is written. The old value is read through
            ' the getter and added to the history before the column is overwritten, so the history
            ' keeps the value from before the change.
            Validator.ValidateProperty(value, GlobalIODoorAlarmTrippedValidationContext)
            Me._propertyHistory.Add("GlobalIODoorAlarmTripped", Me.GlobalIODoorAlarmTripped, Me)
            Me._rowACU.Item("GlobalIODoorAlarmTripped") = value
            OnPropertyChanged(GlobalIODoorAlarmTrippedEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredGlobalIODoorHeldOpen", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property GlobalIODoorHeldOpen() As Boolean
        Get
            Return If(Me._rowACU.RowState = DataRowState.Deleted, Nothing, If(IsDBNull(Me._rowACU.Item("GlobalIODoorHeldOpen")), False, CBool(Me._rowACU.Item("GlobalIODoorHeldOpen"))))
        End Get
        Set(ByVal value As Boolean)
            ' Follows the same sequence as GlobalIODoorAlarmTripped: validate, record the previous
            ' value, write the column, then notify listeners.
            Validator.ValidateProperty(value, GlobalIODoorHeldOpenValidationContext)
            Me._propertyHistory.Add("GlobalIODoorHeldOpen", Me.GlobalIODoorHeldOpen, Me)
            Me._rowACU.Item("GlobalIODoorHeldOpen") = value
            OnPropertyChanged(GlobalIODoorHeldOpenEventArgs)
        End Set
    End Property

    Public Property InvalidCredentialOutput() As AuxiliaryOutput
        Get
            If Me._rowACU.RowState <> DataRowState.Deleted Then
                ' Resolves the output only when nothing is cached, the column holds an ID and
                ' AuxiliaryOutputs exists. First needs an output with that ID in the list and
                ' throws otherwise. On CA8WLS and CA150WLN panels AuxiliaryOutputs is Nothing, so
                ' the getter returns the empty cache.
                If Me._invalidCredentialOutput Is Nothing AndAlso Not IsDBNull(Me._rowACU.Item("InvalidCredentialOutput_ID")) AndAlso Not Me.AuxiliaryOutputs Is Nothing Then _
                    Me._invalidCredentialOutput = Me.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, Me._rowACU.Item("InvalidCredentialOutput_ID")))
            End If
            Return Me._invalidCredentialOutput
        End Get
        Set(ByVal value As AuxiliaryOutput)
            ' The previous output is captured through the getter, resolving it if necessary,
            ' before the cache and the ID column are replaced. Assigning Nothing stores DBNull in
            ' the column.
            Me._propertyHistory.Add("InvalidCredentialOutput", Me.InvalidCredentialOutput, Me)
            Me._invalidCredentialOutput = value
            If Me._invalidCredentialOutput Is Nothing Then
                Me._rowACU.Item("InvalidCredentialOutput_ID") = DBNull.Value
            Else
                Me._rowACU.Item("InvalidCredentialOutput_ID") = Me._invalidCredentialOutput.ID
            End If
            OnPropertyChanged(InvalidCredentialOutputEventArgs)
        End Set
    End Property

    Public Property KeypadDuressOutput() As AuxiliaryOutput
        Get
            If Me._rowACU.RowState <> DataRowState.Deleted Then
                ' Resolved in the same way as InvalidCredentialOutput, but from the
                ' KeypadDuressOutput_ID column.
                If Me._keypadDuressOutput Is Nothing AndAlso Not IsDBNull(Me._rowACU.Item("KeypadDuressOutput_ID")) AndAlso Not Me.AuxiliaryOutputs Is Nothing Then _
                    Me._keypadDuressOutput = Me.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, Me._rowACU.Item("KeypadDuressOutput_ID")))
            End If
            Return Me._keypadDuressOutput
        End Get
        Set(ByVal value As AuxiliaryOutput)
            Me._propertyHistory.Add("KeypadDuressOutput", Me.KeypadDuressOutput, Me)
            Me._keypadDuressOutput = value
            If Me._keypadDuressOutput Is Nothing Then
                Me._rowACU.Item("KeypadDuressOutput_ID") = DBNull.Value
            Else
                Me._rowACU.Item("KeypadDuressOutput_ID") = Me._keypadDuressOutput.ID
            End If
            OnPropertyChanged(KeypadDuressOutputEventArgs)
        End Set
    End Property

    <Range(1, 99, ErrorMessageResourceName:="RangePowerFailureDelay", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property PowerFailureDelay() As Integer?
        Get
            ' A DBNull column or a deleted row gives an empty Integer?. Any other value is unboxed
            ' directly, so the column must hold an Integer.
            Return DirectCast(If(Me._rowACU.RowState = DataRowState.Deleted OrElse IsDBNull(Me._rowACU.Item("PowerFailureDelay")), Nothing, Me._rowACU.Item("PowerFailureDelay")), Integer?)
        End Get
        Set(ByVal value As Integer?)
            ' Range(1, 99) does not reject Nothing, so clearing the delay always passes
            ' validation. A value of 0 or 100 throws before the history or the row changes.
            Validator.ValidateProperty(value, PowerFailureDelayValidationContext)
            Me._propertyHistory.Add("PowerFailureDelay", Me.PowerFailureDelay, Me)
            If value Is Nothing Then
                Me._rowACU.Item("PowerFailureDelay") = DBNull.Value
            Else
                Me._rowACU.Item("PowerFailureDelay") = value
            End If
            OnPropertyChanged(PowerFailureDelayEventArgs)
        End Set
    End Property

    Public Property PowerFailureOutput() As AuxiliaryOutput
        Get
            If Me._rowACU.RowState <> DataRowState.Deleted Then
                ' Resolved in the same way as InvalidCredentialOutput, from the
                ' PowerFailureOutput_ID column.
                If Me._powerFailureOutput Is Nothing AndAlso Not IsDBNull(Me._rowACU.Item("PowerFailureOutput_ID")) AndAlso Not Me.AuxiliaryOutputs Is Nothing Then _
                    Me._powerFailureOutput = Me.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, Me._rowACU.Item("PowerFailureOutput_ID")))
            End If
            Return Me._powerFailureOutput
        End Get
        Set(ByVal value As AuxiliaryOutput)
            ' Tied to PowerFailureDelay. Removing the output clears the delay, and attaching an
            ' output when no ID was stored seeds the delay with 1, the lowest value Range allows.
            ' Replacing one output with another keeps the current delay. Each of these delay
            ' writes goes through the PowerFailureDelay setter, so it adds its own history entry
            ' and change event before the output itself is notified.
            Me._propertyHistory.Add("PowerFailureOutput", Me.PowerFailureOutput, Me)
            Me._powerFailureOutput = value
            If Me._powerFailureOutput Is Nothing Then
                Me.PowerFailureDelay = Nothing
                Me._rowACU.Item("PowerFailureOutput_ID") = DBNull.Value
            Else
                ' Example: with both columns DBNull, assigning an output sets the delay to 1 and
                ' then writes the output ID. If an ID was already stored and the delay is 30, the
                ' delay stays 30.
                If IsDBNull(Me._rowACU.Item("PowerFailureOutput_ID")) Then Me.PowerFailureDelay = 1
                Me._rowACU.Item("PowerFailureOutput_ID") = Me._powerFailureOutput.ID
            End If
            OnPropertyChanged(PowerFailureOutputEventArgs)
        End Set
    End Property

    Public Property TamperOutput() As AuxiliaryOutput
        Get
            If Me._rowACU.RowState <> DataRowState.Deleted Then
                ' Resolved in the same way as InvalidCredentialOutput, from the TamperOutput_ID
                ' column.
                If Me._tamperOutput Is Nothing AndAlso Not IsDBNull(Me._rowACU.Item("TamperOutput_ID")) AndAlso Not Me.AuxiliaryOutputs Is Nothing Then _
                    Me._tamperOutput = Me.AuxiliaryOutputs.First(Function(x) Object.Equals(x.ID, Me._rowACU.Item("TamperOutput_ID")))
            End If
            Return Me._tamperOutput
        End Get
        Set(ByVal value As AuxiliaryOutput)
            Me._propertyHistory.Add("TamperOutput", Me.TamperOutput, Me)
            Me._tamperOutput = value
            If Me._tamperOutput Is Nothing Then
                Me._rowACU.Item("TamperOutput_ID") = DBNull.Value
            Else
                Me._rowACU.Item("TamperOutput_ID") = Me._tamperOutput.ID
            End If
            OnPropertyChanged(TamperOutputEventArgs)
        End Set
    End Property

    Public Property InputAccessDenied() As Boolean
        Get
            Return If(Me._rowACU.RowState = DataRowState.Deleted, Nothing, If(IsDBNull(Me._rowACU.Item("InputAccessDenied")), False, CBool(Me._rowACU.Item("InputAccessDenied"))))
        End Get
        Set(ByVal value As Boolean)
            ' Differs from the other Boolean setters in two ways: the history call gets an extra
            ' True argument, and the value passes through no attribute validation.
            Me._propertyHistory.Add("InputAccessDenied", Me.InputAccessDenied, Me, True)
            Me._rowACU.Item("InputAccessDenied") = value
            OnPropertyChanged(InputAccessDeniedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Returns the error text for one property name, one property at a time. The three
    ''' attribute-validated properties are read through reflection and checked without throwing. The
    ''' anti-passback and output properties never report an error here, and every other name is
    ''' delegated to Panel.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim errorString As String = String.Empty
            Select Case propertyName
                Case "GlobalIODoorAlarmTripped", "GlobalIODoorHeldOpen", "PowerFailureDelay"
                    Try
                        Dim ar As New List(Of ValidationResult)
                        Dim vc As New ValidationContext(Me, Nothing, Nothing) With {.MemberName = propertyName}
                        ' Attribute failures are collected rather than thrown.
                        Validator.TryValidateProperty(Me.GetType().GetProperty(propertyName).GetValue(Me, Nothing), vc, ar)
                        ' Each failing attribute adds one line, so several failures come back as
                        ' newline-separated messages. An ArgumentException raised during this step
                        ' leaves the text empty.
                        If ar.Count > 0 Then
                            Dim sbErrors As New Text.StringBuilder
                            For Each validationResult As ValidationResult In ar
                                sbErrors.AppendLine(validationResult.ErrorMessage)
                            Next
                            errorString = sbErrors.ToString
                        End If
                    Catch ex As ArgumentException
                    End Try
                    ' The extra rule runs only when the attributes passed. Example:
                    ' PowerFailureOutput is set and PowerFailureDelay is empty; Range accepts
                    ' Nothing, so ar is empty and the ProvidePowerFailureDelay message is
                    ' returned. With a delay of 150 the Range message is returned instead, and
                    ' this rule is skipped.
                    If String.IsNullOrEmpty(errorString) Then
                        Select Case propertyName
                            Case "PowerFailureDelay"
                                If Not Me.PowerFailureOutput Is Nothing Then
                                    If Not Me.PowerFailureDelay.HasValue OrElse Me.PowerFailureDelay < 1 Then errorString = Utils.GetResource("ProvidePowerFailureDelay")
                                End If
                        End Select
                    End If
                ' These properties have no field-level checks in the indexer and always return an
                ' empty string.
                Case "AntiPassbackSettings", "InvalidCredentialOutput", "KeypadDuressOutput", "PowerFailureOutput", "TamperOutput"
                Case Else
                    errorString = MyBase.Item(propertyName)
            End Select
            Return errorString
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return Me._wasModified
        End Get
    End Property

    Public ReadOnly Property AuxiliaryOutputs() As AuxiliaryOutputList
        Get
            ' Creates the list on the first read of a non-deleted panel. CA8WLS and CA150WLN
            ' panels never get auxiliary outputs, so callers must allow Nothing. ItemChanged from
            ' the list marks this ACU modified.
            If Me._row.RowState <> DataRowState.Deleted Then
                If Me._auxiliaryOutputs Is Nothing AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                    Me._auxiliaryOutputs = New AuxiliaryOutputList(Me)
                    AddHandler Me._auxiliaryOutputs.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._auxiliaryOutputs
        End Get
    End Property

    Public ReadOnly Property Doors() As DoorList
        Get
            ' Doors exist for every panel type. If the panel row is deleted before the first read,
            ' the property returns Nothing; a list that was created earlier is still returned
            ' after deletion.
            If Me._row.RowState <> DataRowState.Deleted Then
                If Me._doors Is Nothing Then
                    Me._doors = New DoorList(Me)
                    AddHandler Me._doors.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._doors
        End Get
    End Property

    Public ReadOnly Property Inputs() As InputList
        Get
            If Me._row.RowState <> DataRowState.Deleted Then
                ' Inputs follow the same panel-type exclusion as auxiliary outputs.
                If Me._inputs Is Nothing AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                    Me._inputs = New InputList(Me)
                    AddHandler Me._inputs.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._inputs
        End Get
    End Property

    Public ReadOnly Property IOCBInputs() As IOCBList
        Get
            ' IOCB points exist only for types other than CA100, CA200, CA8WLS and CA150WLN; for
            ' those types the property stays Nothing. The second constructor argument selects
            ' input points or output points.
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN AndAlso Me._row.RowState <> DataRowState.Deleted Then
                If Me._iocbInputs Is Nothing Then
                    Me._iocbInputs = New IOCBList(Me, Enums.IOCBType.Input)
                    AddHandler Me._iocbInputs.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._iocbInputs
        End Get
    End Property

    Public ReadOnly Property IOCBOutputs() As IOCBList
        Get
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN AndAlso Me._row.RowState <> DataRowState.Deleted Then
                If Me._iocbOutputs Is Nothing Then
                    Me._iocbOutputs = New IOCBList(Me, Enums.IOCBType.Output)
                    AddHandler Me._iocbOutputs.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._iocbOutputs
        End Get
    End Property

    Public ReadOnly Property IOCBRules() As IOCBRuleList
        Get
            ' IOCB rules follow the same type exclusion as the IOCB point lists.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                If Me._iocbRules Is Nothing Then
                    Me._iocbRules = New IOCBRuleList(Me)
                    AddHandler Me._iocbRules.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._iocbRules
        End Get
    End Property

    Public ReadOnly Property IORules() As IORuleList
        Get
            ' IO rules exclude only CA100, CA8WLS and CA150WLN, so unlike IOCB rules they exist on
            ' CA200. Adding or removing a rule and editing a rule both mark the ACU modified.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                If Me._ioRules Is Nothing Then
                    Me._ioRules = New IORuleList(Me)
                    AddHandler Me._ioRules.CollectionChanged, AddressOf CollectionWasChanged
                    AddHandler Me._ioRules.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            Return Me._ioRules
        End Get
    End Property

    Public ReadOnly Property TimeZonesStatus() As TimeZoneStatusList
        Get
            ' Built without checking whether the panel row is deleted. A CollectionChanged handler
            ' is attached, but CollectionWasChanged ignores this list type, so status changes
            ' never mark the ACU modified.
            If Me._timeZonesStatus Is Nothing Then
                Me._timeZonesStatus = New TimeZoneStatusList(Me)
                AddHandler Me._timeZonesStatus.CollectionChanged, AddressOf CollectionWasChanged
            End If
            Return Me._timeZonesStatus
        End Get
    End Property

    Public ReadOnly Property Readers() As ReaderList
        Get
            ' Created on the first read of a non-deleted panel, for every panel type.
            If Me._row.RowState <> DataRowState.Deleted AndAlso Me._readers Is Nothing Then
                Me._readers = New ReaderList(Me)
                AddHandler Me._readers.ItemChanged, AddressOf ItemWasChanged
            End If
            Return Me._readers
        End Get
    End Property

    ReadOnly Property maxRowVersions As Dictionary(Of String, Long)
        Get
            ' The keys must match the names that RefreshChildren and CheckForChangesInChildren
            ' look up; a missing key would throw KeyNotFoundException. Every entry starts at -1
            ' until the first refresh reads a real version.
            If Me._maxRowVersions Is Nothing Then
                Me._maxRowVersions = New Dictionary(Of String, Long)
                Me._maxRowVersions.Add("AntiPassback", -1L)
                Me._maxRowVersions.Add("AuxiliaryOutputs", -1L)
                Me._maxRowVersions.Add("Readers", -1L)
                Me._maxRowVersions.Add("Doors", -1L)
                Me._maxRowVersions.Add("Inputs", -1L)
                Me._maxRowVersions.Add("IOCBInputs", -1L)
                Me._maxRowVersions.Add("IOCBOutputs", -1L)
                Me._maxRowVersions.Add("IOCBRules", -1L)
                Me._maxRowVersions.Add("IORules", -1L)
            End If
            Return Me._maxRowVersions
        End Get
    End Property

    ReadOnly Property changedGuids As Dictionary(Of String, List(Of Guid))
        Get
            ' Creates one empty list per child collection, keyed in the same way as
            ' maxRowVersions.
            If Me._changedGuids Is Nothing Then
                Me._changedGuids = New Dictionary(Of String, List(Of Guid))
                Me._changedGuids.Add("AntiPassback", New List(Of Guid))
                Me._changedGuids.Add("AuxiliaryOutputs", New List(Of Guid))
                Me._changedGuids.Add("Readers", New List(Of Guid))
                Me._changedGuids.Add("Doors", New List(Of Guid))
                Me._changedGuids.Add("Inputs", New List(Of Guid))
                Me._changedGuids.Add("IOCBInputs", New List(Of Guid))
                Me._changedGuids.Add("IOCBOutputs", New List(Of Guid))
                Me._changedGuids.Add("IOCBRules", New List(Of Guid))
                Me._changedGuids.Add("IORules", New List(Of Guid))
            End If
            Return Me._changedGuids
        End Get
    End Property
#End Region

#Region " ACU Constructor"
    ''' <summary>
    ''' Wraps an existing panel row and fetches the ACU row for it. _wasModified keeps its default
    ''' False, so a loaded ACU starts out unmodified.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)

        ' Built once here and reused by the three attribute-validated setters.
        Me.GlobalIODoorAlarmTrippedValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorAlarmTripped"}
        Me.GlobalIODoorHeldOpenValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorHeldOpen"}
        Me.PowerFailureDelayValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PowerFailureDelay"}

        'Add ACU row to table
        Me._rowACU = DAL.ACU.GetACURow(Me)

        ' PropertyChanged from this object and from its communication settings both go through
        ' PropertyWasChanged, which ignores status-like names.
        AddHandler Me.PropertyChanged, AddressOf PropertyWasChanged
        AddHandler Me.Communication.PropertyChanged, AddressOf PropertyWasChanged

#If Not OFFLINECLIENT Then
        ' Lets ModifiedRowDeleted swap in a replacement ACU row. The handler is attached only when
        ' OFFLINECLIENT is not defined.
        AddHandler DAL.ACU.ACURemovedFromDatabase, AddressOf ModifiedRowDeleted
#End If
    End Sub

    ''' <summary>
    ''' Builds a brand-new ACU: creates its ACU row, names it, fills the default children for the
    ''' type, and marks it modified so that the first Save writes everything.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, ByVal type As Enums.PanelType)
        MyBase.New(parent, type)

        Me.GlobalIODoorAlarmTrippedValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorAlarmTripped"}
        Me.GlobalIODoorHeldOpenValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "GlobalIODoorHeldOpen"}
        Me.PowerFailureDelayValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PowerFailureDelay"}

        'Create The ACU in the database
        Me._rowACU = DAL.ACU.Create(Me.ID)

        'Name and Description
        Me._row.Item("Name") = String.Format("{0} # {1}", Utils.GetResource("ACU"), parent.Panels.Count + 1)

        'Set number of points for new ACU's
        Dim numDoors As Integer
        ' By this point the name has been set to the ACU resource text, then " # ", then the
        ' site's panel count plus one; a site holding 3 panels gives "# 4". The counts chosen
        ' below decide how many items each default child list receives.
        Dim numInputs As Integer
        Dim numOutputs As Integer
        ' Point counts per panel type. Example: CA200 gets 2 doors, 8 inputs and 4 outputs, and
        ' CA150WLN gets 8 doors with no inputs or outputs. Any type not listed, including CA8WLS,
        ' reaches Case Else and throws ArgumentException.
        Select Case type
            Case Enums.PanelType.CA8000
                numDoors = 8 : numInputs = 16 : numOutputs = 16
            Case Enums.PanelType.CA4000
                numDoors = 4 : numInputs = 16 : numOutputs = 16
            Case Enums.PanelType.CA200
                numDoors = 2 : numInputs = 8 : numOutputs = 4
            Case Enums.PanelType.CA100
                numDoors = 1 : numInputs = 2 : numOutputs = 1
            Case Enums.PanelType.KC2A
                numDoors = 2 : numInputs = 4 : numOutputs = 2
            Case Enums.PanelType.KC4A
                numDoors = 4 : numInputs = 4 : numOutputs = 2
            Case Enums.PanelType.KC8A
                numDoors = 8 : numInputs = 8 : numOutputs = 4
            Case Enums.PanelType.CA4500E, Enums.PanelType.CA150WLN
                numDoors = 8 : numInputs = 0 : numOutputs = 0
            Case Else
                Throw New ArgumentException("Invalid ACU type", "type")
        End Select

        'SS-1549 Set GlobalIODoorAlarmTripped to False
        Me._rowACU.Item("GlobalIODoorAlarmTripped") = False

        'SS-1549 Set GlobalIODoorHeldOpen to False
        Me._rowACU.Item("GlobalIODoorHeldOpen") = False

        'SS-1585 Set default value for Input Access Denied to off
        Me._rowACU.Item("InputAccessDenied") = False

        'Add Anti-Passback
        Me._antiPassback = New AntiPassback(Me)
        ' The anti-passback object is created first so its ID can be stored in the ACU row.
        ' Save(transaction) likewise writes it before the panel and ACU rows.
        Me._rowACU.Item("AntiPassback_ID") = Me._antiPassback.ID

        'Add some doors
        Me._doors = DoorList.Create(Me, numDoors)

        'Add Readers
        Me._readers = ReaderList.Create(Me, Me._doors)

        ' Doors are created before readers because ReaderList.Create receives the door list. The
        ' remaining lists are skipped for CA8WLS and CA150WLN, matching the lazy getters, so those
        ' fields stay Nothing.
        If Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then

            'Add Aux Outputs
            Me._auxiliaryOutputs = AuxiliaryOutputList.Create(Me, numOutputs)

            'Add Inputs
            Me._inputs = InputList.Create(Me, numInputs)

            ' IOCB points and rules are created only outside CA100 and CA200. The rule list is
            ' built from both point lists, so those lists must exist first.
            If type <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 Then

                'Add IOCBs
                Me._iocbInputs = IOCBList.Create(Me, Enums.IOCBType.Input)
                ' These handlers are attached as soon as each list exists. Readers, doors, inputs,
                ' outputs and time-zone status get their handlers at the end of the constructor,
                ' after _wasModified is set.
                AddHandler _iocbInputs.ItemChanged, AddressOf Me.ItemWasChanged
                Me._iocbOutputs = IOCBList.Create(Me, Enums.IOCBType.Output)
                AddHandler Me._iocbOutputs.ItemChanged, AddressOf Me.ItemWasChanged

                'Add IOCB rules
                Me._iocbRules = IOCBRuleList.Create(Me, Me._iocbInputs, Me._iocbOutputs)
                AddHandler Me._iocbRules.ItemChanged, AddressOf Me.ItemWasChanged
            End If

            'Add IO rules
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                ' Starts empty, unlike the lists built by Create with the counts above.
                Me._ioRules = New IORuleList(Me)
                AddHandler Me._ioRules.CollectionChanged, AddressOf CollectionWasChanged
                AddHandler Me._ioRules.ItemChanged, AddressOf Me.ItemWasChanged
            End If
        End If

        'Create TimeZoneStatus items
        Me._timeZonesStatus = TimeZoneStatusList.Create(Me)

        ' Marked modified so that Validate and both Save overloads do not skip the new ACU.
        Me._wasModified = True

        AddHandler Me.PropertyChanged, AddressOf PropertyWasChanged
        AddHandler Me.Communication.PropertyChanged, AddressOf PropertyWasChanged

#If Not OFFLINECLIENT Then
        AddHandler DAL.ACU.ACURemovedFromDatabase, AddressOf ModifiedRowDeleted
#End If

        'Set event handlers
        AddHandler Me._readers.ItemChanged, AddressOf Me.ItemWasChanged
        AddHandler Me._timeZonesStatus.CollectionChanged, AddressOf CollectionWasChanged
        ' The checks repeat the type exclusion because _inputs and _auxiliaryOutputs are Nothing
        ' on CA8WLS and CA150WLN panels, and attaching a handler to Nothing would throw.
        If Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
            AddHandler Me._inputs.ItemChanged, AddressOf Me.ItemWasChanged
        End If
        AddHandler Me._doors.ItemChanged, AddressOf Me.ItemWasChanged
        If Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
            AddHandler Me._auxiliaryOutputs.ItemChanged, AddressOf Me.ItemWasChanged
        End If

    End Sub
#End Region

#Region " Save methods"
    ''' <summary>
    ''' Validates this ACU and its loaded children into the given list, clearing it first. Passing
    ''' Nothing validates into a local list the caller never sees, so only the Boolean result is
    ''' useful in that case. An unmodified ACU is not checked at all and reports True.
    ''' </summary>
    Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        Else
            validationErrors.Clear()
        End If

        If Me._wasModified Then
            ' Panel-level checks run first, then each loaded child in turn. All of them append to
            ' the same list, so the result is False if any one of them reported an error.
            MyBase.Validate(validationErrors)
            If Not Me._antiPassback Is Nothing Then Me._antiPassback.Validate(validationErrors)
            If Not Me._auxiliaryOutputs Is Nothing Then
                For Each ao As AuxiliaryOutput In Me.AuxiliaryOutputs
                    ao.Validate(validationErrors)
                Next
            End If
            If Not Me._doors Is Nothing Then
                For Each door As Door In Me.Doors
                    door.Validate(validationErrors)
                Next
            End If
            If Not Me._readers Is Nothing Then
                For Each reader As Reader In Me.Readers
                    reader.Validate(validationErrors)
                Next
            End If
            If Not Me._inputs Is Nothing Then
                For Each i As Input In Me.Inputs
                    i.Validate(validationErrors)
                Next
            End If

            ' The type checks match those in the getters. A child list that was never loaded is
            ' skipped rather than created.
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                If Not Me._iocbInputs Is Nothing Then
                    For Each i As IOCB In Me._iocbInputs
                        i.Validate(validationErrors)
                    Next
                End If
                If Not Me._iocbOutputs Is Nothing Then
                    For Each i As IOCB In Me._iocbOutputs
                        i.Validate(validationErrors)
                    Next
                End If
                If Not Me._iocbRules Is Nothing Then
                    For Each i As IOCBRule In Me.IOCBRules
                        i.Validate(validationErrors)
                    Next
                End If
            End If

            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN AndAlso Not Me._ioRules Is Nothing Then
                For Each ioRule As IORule In Me.IORules
                    ioRule.Validate(validationErrors)
                Next
            End If
        End If
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Saves this ACU in its own connection and transaction. Nothing happens when the ACU is
    ''' unmodified or the database is marked unreachable. Validation errors throw
    ''' ValvivioValidationException before any connection is opened.
    ''' </summary>
    Overloads Sub Save()
        If Me._wasModified Then

            Dim saved As Boolean = False
            ' Captured before the transaction runs, so that the post-commit step works from the
            ' state the ACU had before the save.
            Dim ACUWasDeleted As Boolean = Me.RowWasDeletedInDatabase

            If Me._validationErrors Is Nothing Then
                Me._validationErrors = New List(Of ValvivioValidationError)
            Else
                Me._validationErrors.Clear()
            End If

            If Not Me.Validate(Me._validationErrors) Then Throw New ValvivioValidationException(Me._validationErrors)

            ' And evaluates both operands; the result is True only for a new ACU whose row was not
            ' deleted in the database.
            Dim isAddedNonDeletedACU = Me.IsNew And Not Me.RowWasDeletedInDatabase

            ' When the database is marked unreachable, the method returns silently and the ACU
            ' stays modified.
            If DatabaseState.CanConnect Then
                Using cnx = Common.GetNewConnection

                    Try
                        cnx.Open()
                        Using tx = cnx.BeginTransaction
                            Try

                                ' Every write inside Save(transaction) shares tx, so a failure in
                                ' any child rolls back the whole ACU.
                                Me.Save(tx)
                                tx.Commit()
                                saved = True
                            Catch ex As DBConcurrencyException
                                tx.Rollback()
                                Throw New ValvivioConcurrencyException
                            Catch ex2 As NoLicensesAvailableException
                                tx.Rollback()
                                Throw ex2
                            Catch exSql As SqlClient.SqlException
                                tx.Rollback()
                                If exSql.Number = 2627 Or exSql.Number = 2601 Or exSql.Number = 547 Then 'Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object. The statement has been terminated | Cannot insert duplicate key row in object with unique index. The duplicate key value is (1111). | The INSERT statement conflicted with the FOREIGN KEY constraint "childFK". The conflict occurred in database, table, column.
                                    Throw New ValvivioConcurrencyException
                                Else
                                    ErrorManagement.LogError(exSql.ToString)
                                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), exSql)
                                End If
                            Catch ItemAlreadyDeleted As ItemAlreadyDeleted
                                tx.Rollback()
                                Throw ItemAlreadyDeleted
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString & Environment.NewLine & ex.StackTrace & Environment.NewLine)
                                tx.Rollback()
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                            End Try
                        End Using
                    Catch ex As SqlClient.SqlException
                        'Display nice friendly error message to user (database server is probably turned off). Logging a string instead of an exception 
                        'because we do not care about the stack trace of every single time that the user selects something while the server is off
                        'and each time the stack trace will be unique anyway because of the references to different line numbers for each code line.
                        ErrorManagement.LogError(ex.ToString)
                        ' A failure to open the connection clears the shared CanConnect flag, so
                        ' later calls that check it skip the database.
                        DatabaseState.CanConnect = False
                        Exit Sub
                    End Try
                End Using

                ' In-memory state is accepted only after the commit. The ACU is then refreshed
                ' from the database.
                If saved Then
                    Me.AcceptChanges()

                    ' Both operands are plain Booleans. The site refreshes door group access
                    ' levels for an ACU that was new, or whose row had been deleted in the
                    ' database, before this save.
                    If isAddedNonDeletedACU Or ACUWasDeleted Then DirectCast(Me.Parent, Site).RefreshDoorGroupAccessLevels(Me, True)

                    Me.Refresh()

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes this ACU and its loaded children inside the caller's transaction without committing.
    ''' The caller decides between commit and rollback and must call AcceptChanges after a commit.
    ''' </summary>
    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        Dim isAddedNonDeletedACU = Me.IsNew
        Dim ACUwasDeleted As Boolean = Me.RowWasDeletedInDatabase
        If Me._wasModified Then
            Dim operation As SystemTransactionType = Nothing
            ' The system transaction type comes from the base panel row. A Detached row has never
            ' been added to its table, so it counts as Created.
            If Me._row.RowState = DataRowState.Detached Then
                operation = SystemTransactionType.Created
            ElseIf Me._row.RowState = DataRowState.Deleted Then
                operation = SystemTransactionType.Deleted
            Else
                operation = SystemTransactionType.Updated
            End If

            ' Write order: the anti-passback settings, which AntiPassback_ID references; the panel
            ' row through the base Save, told whether the ACU row has pending changes; auxiliary
            ' outputs and readers; door group access levels; the server packages; the ACU row;
            ' then doors, inputs, IOCB points, rules and time-zone status.
            If Not Me._antiPassback Is Nothing Then Me._antiPassback.Save(transaction)
            Me.Save(Me._rowACU.RowState <> DataRowState.Unchanged, transaction)
            If Not Me._auxiliaryOutputs Is Nothing Then Me._auxiliaryOutputs.Save(transaction)
            If Not Me._readers Is Nothing Then Me._readers.Save(transaction)

            ' Door group access levels are saved only for an ACU that is new or whose row was
            ' deleted in the database.
            If isAddedNonDeletedACU OrElse ACUwasDeleted Then
                DirectCast(Me.Parent, Site).SaveNewDoorGroupAccessLevels(Me, transaction)
            End If

            ' Packages are queued only for an ACU that is not Disabled and whose ACU row changed
            ' or which is new. A change that touches only panel columns or children queues none
            ' here. The IO rule door settings row and the input access denied row are added only
            ' when Comms returns one, and the input access denied row only for CA100.
            If Not Object.Equals(Me.Status, Enums.PanelStatus.Disabled) AndAlso (Me._rowACU.RowState = DataRowState.Modified Or isAddedNonDeletedACU) Then
                'Create Packages to send to server
                Me._CommsACURows = Comms.CreateACUDefaultOutputsPackageRows(Me)
                Dim ioDoorSettingsRow = Comms.CreateIORuleDoorSettingsPackageRows(Me)
                If ioDoorSettingsRow IsNot Nothing Then
                    Me._CommsACURows.Add(ioDoorSettingsRow)
                End If
                If Me.PanelType = Enums.PanelType.CA100 Then
                    Dim inputAccessDeniedRow = Comms.CreateInputAccessDeniedPackageRows(Me)
                    If inputAccessDeniedRow IsNot Nothing Then
                        Me._CommsACURows.Add(inputAccessDeniedRow)
                    End If
                End If
            End If

            'Write packages to database
            For Each row In Me._CommsACURows
                ' Each row is added to the server package store and saved in the same transaction,
                ' so the packages persist only if the ACU save commits.
                ServerPackage.Add(row)
                ServerPackage.Save(row, transaction)
            Next

            DAL.ACU.Add(Me._rowACU)
            DAL.ACU.Save(Me._rowACU, transaction)

            If Not Me._doors Is Nothing Then Me._doors.Save(transaction)
            If Not Me._inputs Is Nothing Then Me._inputs.Save(transaction)
            If Not Me._iocbInputs Is Nothing Then Me._iocbInputs.Save(transaction)
            If Not Me._iocbOutputs Is Nothing Then Me._iocbOutputs.Save(transaction)

            If Not Me._iocbRules Is Nothing Then Me._iocbRules.Save(transaction)
            If Not Me._ioRules Is Nothing Then Me._ioRules.Save(transaction)

            If Not Me._timeZonesStatus Is Nothing Then Me._timeZonesStatus.Save(transaction)

            'Save system transaction if appropriate
            If Not Me._savedSystemTransaction Is Nothing Then Me._savedSystemTransaction.RejectChanges()
            ' The previous saved system transaction has just been rejected, so each call builds a
            ' fresh one from the whole property history. ManageLicenses runs inside the same
            ' transaction, after all children have been written.
            Me.ManageLicenses(transaction)

            ' A pending deletion record replaces the property-history record. If there is no
            ' deletion record and no recorded history, no system transaction is written.
            If Me._deletedSystemTransaction Is Nothing AndAlso Me._propertyHistory.Count > 0 Then
                Me._savedSystemTransaction = PropertyHistory.CreateSystemTransaction(operation, New List(Of Object)({Me}), Me._propertyHistory, DirectCast(Me.Parent, Site))
                Me._savedSystemTransaction.Save(transaction)
            ElseIf Me._deletedSystemTransaction IsNot Nothing Then
                Me._deletedSystemTransaction.Save(transaction)
            End If


        End If
    End Sub

    ''' <summary>
    ''' Saves several ACUs in one transaction, but only their point collections (readers, doors,
    ''' inputs, IOCB points), not the panel or ACU rows. All ACUs are validated first and every
    ''' error is thrown together. The sequence is enumerated three times, so it must yield the same
    ''' ACUs on each pass.
    ''' </summary>
    Public Shared Sub SaveACUDevices(ByVal acus As IEnumerable(Of ACU))
        If DatabaseState.CanConnect Then

            Dim validationErrors = New List(Of ValvivioValidationError)

            For Each device In acus
                Dim deviceErrors As New List(Of ValvivioValidationError)
                device.Validate(deviceErrors)
                validationErrors.AddRange(deviceErrors)
            Next

            If validationErrors IsNot Nothing AndAlso validationErrors.Count > 0 Then Throw New ValvivioValidationException(validationErrors)

            Dim saved As Boolean = False

            Using cnx = Common.GetNewConnection

                Try
                    cnx.Open()
                    Using tx = cnx.BeginTransaction
                        Try
                            For Each device In acus
                                ' A deleted ACU aborts the whole batch with ItemAlreadyDeleted,
                                ' which rolls back any ACU already written in this transaction.
                                If device.IsDeleted Then Throw New ItemAlreadyDeleted
                                device.SaveChildren(tx)
                            Next
                            tx.Commit()
                            saved = True
                        Catch ex As DBConcurrencyException
                            tx.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ItemAlreadyDeleted As ItemAlreadyDeleted
                            tx.Rollback()
                            Throw ItemAlreadyDeleted
                        Catch exSql As SqlClient.SqlException
                            tx.Rollback()
                            If exSql.Number = 2627 Or exSql.Number = 2601 Or exSql.Number = 547 Then 'Violation of PRIMARY KEY constraint. Cannot insert duplicate key in object. The statement has been terminated | Cannot insert duplicate key row in object with unique index. The duplicate key value is (1111). | The INSERT statement conflicted with the FOREIGN KEY constraint "childFK". The conflict occurred in database, table, column.
                                Throw New ValvivioConcurrencyException
                            Else
                                ErrorManagement.LogError(exSql.ToString)
                                Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), exSql)
                            End If
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString & Environment.NewLine & ex.StackTrace & Environment.NewLine)
                            tx.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                Catch ex As SqlClient.SqlException
                    'Display nice friendly error message to user (database server is probably turned off). Logging a string instead of an exception 
                    'because we do not care about the stack trace of every single time that the user selects something while the server is off
                    'and each time the stack trace will be unique anyway because of the references to different line numbers for each code line.
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
            End Using

            If saved Then
                Dim sites As New List(Of Site)
                ' Each distinct parent site refreshes its panel list once; for example, three ACUs
                ' on two sites cause two refreshes.
                For Each device In acus
                    If Not sites.Contains(DirectCast(device.Parent, Site)) Then sites.Add(DirectCast(device.Parent, Site))
                    device.AcceptChanges()
                Next

                For Each parentSite In sites
                    parentSite.Panels.Refresh()
                Next
            End If

        End If

    End Sub

    ''' <summary>
    ''' Writes the point collections only. Doors get an extra True flag that the full save does not
    ''' pass, and the IOCB lists use the same type checks as elsewhere.
    ''' </summary>
    Private Sub SaveChildren(ByVal transaction As DbTransaction)
        If Not Me._readers Is Nothing Then Me._readers.Save(transaction)
        If Not Me._doors Is Nothing Then Me._doors.Save(transaction, True)
        If Not Me._inputs Is Nothing Then Me._inputs.Save(transaction)
        If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
            If Not Me._iocbInputs Is Nothing Then Me._iocbInputs.Save(transaction)
            If Not Me._iocbOutputs Is Nothing Then Me._iocbOutputs.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' True deletes in the database immediately. False only marks the rows deleted in memory, so
    ''' that a later Save(transaction) writes the deletion.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
        Me._wasModified = True
        If saveDelete Then
            Me.Delete()
        Else
            Me.DeleteACU()
        End If
    End Sub

    ''' <summary>
    ''' Marks everything deleted in memory, then writes the deletion in its own transaction. When
    ''' the database is marked unreachable, nothing happens at all, not even the in-memory delete.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        If DatabaseState.CanConnect Then
            Me._wasModified = True
            Dim refreshSettings = False

            Me.DeleteACU()

            Using cnx = Common.GetNewConnection

                Try
                    cnx.Open()

                    Using tx = cnx.BeginTransaction
                        Try

                            ' Door group access levels are removed only when readers were loaded.
                            ' The base Save receives True so the panel rows are written.
                            If Not Me._readers Is Nothing Then DirectCast(Me.Parent, Site).DoorGroupAccessLevels.Delete(Me, tx)
                            Me.Save(True, tx)
                            If Me._deletedSystemTransaction IsNot Nothing Then Me._deletedSystemTransaction.Save(tx)

                            Me.ManageLicenses(tx)
                            tx.Commit()
                            refreshSettings = True
                        Catch ex As DBConcurrencyException
                            refreshSettings = True
                        Catch ItemAlreadyDeleted As ItemAlreadyDeleted
                            refreshSettings = True
                        Catch ex As Exception
                            ErrorManagement.LogError(ex.ToString & Environment.NewLine & ex.StackTrace & Environment.NewLine)
                            tx.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredDeleting"), ex)
                        End Try
                    End Using
                Catch ex As SqlClient.SqlException
                    'Display nice friendly error message to user (database server is probably turned off). Logging a string instead of an exception 
                    'because we do not care about the stack trace of every single time that the user selects something while the server is off
                    'and each time the stack trace will be unique anyway because of the references to different line numbers for each code line.
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try
            End Using

            ' Only after the commit (or one of the two tolerated conflicts) are the deleted rows
            ' accepted locally. The site then reloads its transaction settings and time-zone
            ' statuses.
            If refreshSettings Then
                Me.AcceptChanges()

                Dim Site As Site = DirectCast(Me.Parent, Site)
                Site.RefreshTransactionSettings()
                Site.RefreshTimeZoneStatuses()
            End If

        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Accepts the panel row, the ACU row, every loaded child, the queued package rows, the deleted
    ''' door group access level rows and both system transactions, then clears the history and the
    ''' modified flag. Call it only after the database commit.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        DAL.ACU.AcceptChanges(Me._rowACU)
        If Not Me._antiPassback Is Nothing Then Me._antiPassback.AcceptChanges()
        If Not Me._auxiliaryOutputs Is Nothing Then Me._auxiliaryOutputs.AcceptChanges()
        If Not Me._readers Is Nothing Then Me._readers.AcceptChanges()
        If Not Me._doors Is Nothing Then Me._doors.AcceptChanges()
        If Not Me._inputs Is Nothing Then Me._inputs.AcceptChanges()
        If Not Me._iocbInputs Is Nothing Then Me._iocbInputs.AcceptChanges()
        If Not Me._iocbOutputs Is Nothing Then Me._iocbOutputs.AcceptChanges()
        If Not Me._iocbRules Is Nothing Then Me._iocbRules.AcceptChanges()
        If Not Me._ioRules Is Nothing Then Me._ioRules.AcceptChanges()
        If Not Me._timeZonesStatus Is Nothing Then Me._timeZonesStatus.AcceptChanges()

        For Each row In Me._CommsACURows
            ServerPackage.AcceptChanges(row)
        Next
        Me._CommsACURows.Clear()

        If Not Me._dgalRows Is Nothing Then DirectCast(Me.Parent, Site).AcceptChangesDoorGroupAccessLevels(Me._dgalRows)

        Me._propertyHistory.Clear()
        If Not Me._savedSystemTransaction Is Nothing Then Me._savedSystemTransaction.AcceptChanges() : Me._savedSystemTransaction = Nothing
        If Not Me._deletedSystemTransaction Is Nothing Then Me._deletedSystemTransaction.AcceptChanges() : Me._deletedSystemTransaction = Nothing

        Me._wasModified = False
    End Sub

    ''' <summary>
    ''' Restores the last accepted values. Children and package rows are rejected before the base
    ''' panel row.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        'Invalidate the child object (Note: need to do before MyBase.RejectChanges because of the RowRefresh event handling)
        Me._invalidCredentialOutput = Nothing
        Me._keypadDuressOutput = Nothing
        Me._powerFailureOutput = Nothing
        Me._tamperOutput = Nothing

        If Not Me._antiPassback Is Nothing Then Me._antiPassback.RejectChanges()
        If Not Me._auxiliaryOutputs Is Nothing Then Me._auxiliaryOutputs.RejectChanges()
        If Not Me._readers Is Nothing Then Me._readers.RejectChanges()
        If Not Me._doors Is Nothing Then Me._doors.RejectChanges()
        If Not Me._inputs Is Nothing Then Me._inputs.RejectChanges()
        If Not Me._iocbInputs Is Nothing Then Me._iocbInputs.RejectChanges()
        If Not Me._iocbOutputs Is Nothing Then Me._iocbOutputs.RejectChanges()
        If Not Me._iocbRules Is Nothing Then Me._iocbRules.RejectChanges()
        If Not Me._ioRules Is Nothing Then Me._ioRules.RejectChanges()
        If Not Me._timeZonesStatus Is Nothing Then Me._timeZonesStatus.RejectChanges()

        For Each row In Me._CommsACURows
            ServerPackage.RejectChanges(row)
        Next

        MyBase.RejectChanges()
        ' A Detached ACU row belongs to an ACU that was never saved, so PanelRejected handles it
        ' instead of restoring values.
        If Me._rowACU.RowState <> DataRowState.Detached Then

            Me._rowACU.RejectChanges()
            'Note: Must raise property changed events or bindings will not refresh. 
            'Panel bindings get refreshed when the panel fires property changed event when panel row gets rejected
            If Me._row.RowState <> DataRowState.Detached Then RaisePropertyChangedEvents()
        Else
            PanelRejected()
        End If

        ' The site rolls back this ACU's door group access level changes whatever state the ACU
        ' row is in.
        DirectCast(Me.Parent, Site).RejectChangesDoorGroupAccessLevels(Me)
        Me._CommsACURows.Clear()

        Me._propertyHistory.Clear()

        If Not Me._savedSystemTransaction Is Nothing Then Me._savedSystemTransaction.RejectChanges() : Me._savedSystemTransaction = Nothing
        If Not Me._deletedSystemTransaction Is Nothing Then Me._deletedSystemTransaction.RejectChanges() : Me._deletedSystemTransaction = Nothing

        Me._wasModified = False
    End Sub

    ''' <summary>
    ''' Reloads from the database without letting the refresh count as an edit. IsRefreshing
    ''' silences the change handlers, and _wasModified is restored at the end. The panel's original
    ''' row version from before the refresh is passed to CheckForChanges. If that version is below
    ''' zero, the modified flag is cleared instead of restored.
    ''' </summary>
    Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Me.IsRefreshing = True

        Dim wasModified = Me._wasModified
        Dim s = Me.OriginalRowVersion
        Me.RefreshPanel(keepChanges, Me.WasModified)
        DAL.ACU.RefreshPanel(Me.ID, keepChanges)
        Me.CheckForChanges(s)
        Me.RefreshChildren(keepChanges)
        Me._wasModified = wasModified

        If s < 0 Then
            Me._wasModified = False
        End If

        Me.IsRefreshing = False
    End Sub

    ''' <summary>
    ''' Refreshes each loaded child, first recording its maximum row version from the database for
    ''' CheckForChangesInChildren.
    ''' </summary>
    Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        Dim wasModified = Me._wasModified
        ' When local edits are kept but the ACU row was deleted in the database, every loaded
        ' child ID goes into its changedGuids list, so each collection's Refresh receives the full
        ' set of IDs. Each list is filled only while it is still empty. And evaluates both
        ' operands, which does not change the outcome because changedGuids creates its lists when
        ' first read.
        If keepChanges And Me.RowWasDeletedInDatabase Then
            If Not Me._antiPassback Is Nothing And Me.changedGuids.Item("AntiPassback").Count = 0 Then Me.changedGuids.Item("AntiPassback").Add(Me._antiPassback.ID)
            If Not Me._auxiliaryOutputs Is Nothing And Me.changedGuids.Item("AuxiliaryOutputs").Count = 0 Then
                For Each item As AuxiliaryOutput In Me._auxiliaryOutputs
                    Me.changedGuids.Item("AuxiliaryOutputs").Add(item.ID)
                Next
            End If
            If Not Me._readers Is Nothing And Me.changedGuids.Item("Readers").Count = 0 Then
                For Each item As Reader In Me._readers
                    Me.changedGuids.Item("Readers").Add(item.ID)
                Next
            End If
            If Not Me._doors Is Nothing And Me.changedGuids.Item("Doors").Count = 0 Then
                For Each item As Door In Me._doors
                    Me.changedGuids.Item("Doors").Add(item.ID)
                Next
            End If
            If Not Me._inputs Is Nothing And Me.changedGuids.Item("Inputs").Count = 0 Then
                For Each item As Input In Me._inputs
                    Me.changedGuids.Item("Inputs").Add(item.ID)
                Next
            End If
            If Not Me._iocbInputs Is Nothing And Me.changedGuids.Item("IOCBInputs").Count = 0 Then
                For Each item As IOCB In Me._iocbInputs
                    Me.changedGuids.Item("IOCBInputs").Add(item.ID)
                Next
            End If
            If Not Me._iocbOutputs Is Nothing And Me.changedGuids.Item("IOCBOutputs").Count = 0 Then
                For Each item As IOCB In Me._iocbOutputs
                    Me.changedGuids.Item("IOCBOutputs").Add(item.ID)
                Next
            End If

            If Not Me._iocbRules Is Nothing And Me.changedGuids.Item("IOCBRules").Count = 0 Then
                For Each item As IOCBRule In Me._iocbRules
                    Me.changedGuids.Item("IOCBRules").Add(item.ID)
                Next
            End If

            If Not Me._ioRules Is Nothing And Me.changedGuids.Item("IORules").Count = 0 Then
                For Each item As IORule In Me._ioRules
                    Me.changedGuids.Item("IORules").Add(item.ID)
                Next
            End If

            'SS-1921
            If Not Me._readers Is Nothing Then DirectCast(Me.Parent, Site).DoorGroupAccessLevels.ResetModifiedRowsThatWereDeleted(Me)

        End If


        ' Each version is read just before the matching Refresh and kept in maxRowVersions for the
        ' check that runs after all children are refreshed.
        If Not Me._antiPassback Is Nothing Then
            Me.maxRowVersions.Item("AntiPassback") = DAL.AntiPassback.GetMaxRowVersion(Me._antiPassback.ID)
            Me._antiPassback.Refresh(keepChanges, Me.changedGuids.Item("AntiPassback"))
        End If
        If Not Me._auxiliaryOutputs Is Nothing Then
            Me.maxRowVersions.Item("AuxiliaryOutputs") = DAL.AuxiliaryOutput.GetMaxRowVersion(Me.ID)
            Me._auxiliaryOutputs.Refresh(keepChanges, Me.changedGuids.Item("AuxiliaryOutputs"))
        End If
        If Not Me._readers Is Nothing Then
            Me.maxRowVersions.Item("Readers") = DAL.Reader.GetMaxRowVersion(Me.ID)
            Me._readers.Refresh(keepChanges, Me.changedGuids.Item("Readers"))
        End If
        If Not Me._doors Is Nothing Then
            Me.maxRowVersions.Item("Doors") = DAL.Door.GetMaxRowVersion(Me.ID)
            Me._doors.Refresh(keepChanges, Me.changedGuids.Item("Doors"))
        End If
        If Not Me._inputs Is Nothing Then
            Me.maxRowVersions.Item("Inputs") = DAL.Input.GetMaxRowVersion(Me.ID)
            Me._inputs.Refresh(keepChanges, Me.changedGuids.Item("Inputs"))
        End If
        If Not Me._iocbInputs Is Nothing Then
            Me.maxRowVersions.Item("IOCBInputs") = DAL.IOCB.GetMaxRowVersion(Me.ID, Enums.IOCBType.Input)
            Me._iocbInputs.Refresh(keepChanges, Me.changedGuids.Item("IOCBInputs"))
        End If
        If Not Me._iocbOutputs Is Nothing Then
            Me.maxRowVersions.Item("IOCBOutputs") = DAL.IOCB.GetMaxRowVersion(Me.ID, Enums.IOCBType.Output)
            Me._iocbOutputs.Refresh(keepChanges, Me.changedGuids.Item("IOCBOutputs"))
        End If
        If Not Me._iocbRules Is Nothing Then
            Me.maxRowVersions.Item("IOCBRules") = DAL.IOCBRule.GetMaxRowVersion(Me.ID)
            Me._iocbRules.Refresh(keepChanges, Me.changedGuids.Item("IOCBRules"))
        End If
        If Not Me._ioRules Is Nothing Then
            Me.maxRowVersions.Item("IORules") = DAL.IORule.GetMaxRowVersion(Me.ID)
            Me._ioRules.Refresh(keepChanges, Me.changedGuids.Item("IORules"))
        End If

        ' The anti-passback settings and auxiliary outputs are checked without a version; the
        ' other collections compare against the versions captured above.
        Me.CheckForChangesInChildren()

        Me._wasModified = wasModified
    End Sub

    ''' <summary>
    ''' An unmodified ACU whose row was deleted in the database removes itself from the site's panel
    ''' list. Otherwise change events are raised only when the row version grew; for example, 12 now
    ''' against 10 passed in raises them. A current version of 0 or less never does.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Dim wasModified = Me._wasModified
        If Not Me.WasModified And Me.RowWasDeletedInDatabase Then
            Dim index = DirectCast(Me.Parent, Site).Panels.IndexOf(Me)
            If index >= 0 Then DirectCast(Me.Parent, Site).Panels.RemoveAt(index)
        Else
            Me.CheckForChanges()
            If Me.OriginalRowVersion > 0 AndAlso Me.OriginalRowVersion > maxRowVersion Then Me.RaisePropertyChangedEvents()
            Me._wasModified = wasModified
        End If
    End Sub

    Protected Friend Sub CheckForChangesInChildren()
        If Not Me._antiPassback Is Nothing Then Me._antiPassback.CheckForChanges()
        If Not Me._auxiliaryOutputs Is Nothing Then Me._auxiliaryOutputs.CheckForChanges()
        If Not Me._readers Is Nothing Then Me._readers.CheckForChanges(Me.maxRowVersions.Item("Readers"))
        If Not Me._doors Is Nothing Then Me._doors.CheckForChanges(Me.maxRowVersions.Item("Doors"))
        If Not Me._inputs Is Nothing Then Me._inputs.CheckForChanges(Me.maxRowVersions.Item("Inputs"))
        If Not Me._iocbInputs Is Nothing Then Me._iocbInputs.CheckForChanges(Me.maxRowVersions.Item("IOCBInputs"))
        If Not Me._iocbOutputs Is Nothing Then Me._iocbOutputs.CheckForChanges(Me.maxRowVersions.Item("IOCBOutputs"))
        If Not Me._iocbRules Is Nothing Then Me._iocbRules.CheckForChanges(Me.maxRowVersions.Item("IOCBRules"))
        If Not Me._ioRules Is Nothing Then Me._ioRules.CheckForChanges(Me.maxRowVersions.Item("IORules"))
    End Sub

    ''' <summary>
    ''' Builds every child list the panel type allows and resolves the cached references. Deleted
    ''' and detached panel rows are skipped. The flag is restored at the end so loading never counts
    ''' as an edit.
    ''' </summary>
    Sub LoadAll()
        If Me._row.RowState <> DataRowState.Deleted AndAlso Me._row.RowState <> DataRowState.Detached Then
            Dim wasModified = Me._wasModified

            If Me._auxiliaryOutputs Is Nothing AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                Me._auxiliaryOutputs = New AuxiliaryOutputList(Me)
                AddHandler Me._auxiliaryOutputs.ItemChanged, AddressOf ItemWasChanged
            End If
            If Me._doors Is Nothing Then
                Me._doors = New DoorList(Me)
                AddHandler Me._doors.ItemChanged, AddressOf ItemWasChanged
            End If
            If Me._inputs Is Nothing AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                Me._inputs = New InputList(Me)
                AddHandler Me._inputs.ItemChanged, AddressOf ItemWasChanged
            End If
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
                If Me._iocbInputs Is Nothing Then
                    Me._iocbInputs = New IOCBList(Me, Enums.IOCBType.Input)
                    AddHandler Me._iocbInputs.ItemChanged, AddressOf ItemWasChanged
                End If
                If Me._iocbOutputs Is Nothing Then
                    Me._iocbOutputs = New IOCBList(Me, Enums.IOCBType.Output)
                    AddHandler Me._iocbOutputs.ItemChanged, AddressOf ItemWasChanged
                End If
                If Me._iocbRules Is Nothing Then
                    Me._iocbRules = New IOCBRuleList(Me)
                    AddHandler Me._iocbRules.ItemChanged, AddressOf ItemWasChanged
                End If
            End If
            If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN AndAlso Me._ioRules Is Nothing Then
                Me._ioRules = New IORuleList(Me)
                AddHandler Me._ioRules.ItemChanged, AddressOf ItemWasChanged
                AddHandler Me._ioRules.CollectionChanged, AddressOf CollectionWasChanged
            End If

            If Me._readers Is Nothing Then
                Me._readers = New ReaderList(Me)
                AddHandler Me._readers.ItemChanged, AddressOf ItemWasChanged
            End If

            ' Reading each property triggers its lazy lookup; assigning the result back only
            ' stores the same object in the field. The output lookups need AuxiliaryOutputs, so
            ' the lists above must be created first.
            Me._antiPassback = Me.AntiPassbackSettings
            Me._invalidCredentialOutput = Me.InvalidCredentialOutput
            Me._keypadDuressOutput = Me.KeypadDuressOutput
            Me._powerFailureOutput = Me.PowerFailureOutput
            Me._tamperOutput = Me.TamperOutput

            ' Asks the site to load its door group access levels as part of loading this ACU.
            DirectCast(Me.Parent, Site).LoadDoorGroupAccessLevels()

            Me._wasModified = wasModified
        End If
    End Sub
#End Region

#Region " Database commands"
    ''' <summary>
    ''' Returns Guid.Empty without an error when the current principal is not a ValvivioPrincipal,
    ''' or when the database is unreachable. Unlocking requires CanDisarm and locking requires
    ''' CanArm. The role check runs before the database check, so a user without the role gets
    ''' SecurityException even offline.
    ''' </summary>
    Function DoorArmedStatusAll(UnlockAll As Boolean) As Guid
        Dim key As System.Guid = Guid.Empty

        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then Return key

        If UnlockAll Then
            If Not user.IsInRole("CanDisarm") Then Throw New SecurityException(Utils.GetResource("CanDisarm"))
        Else
            If Not user.IsInRole("CanArm") Then Throw New SecurityException(Utils.GetResource("CanArm"))
        End If

        ' Returns the key from the Comms package. The attempt is also recorded as a system
        ' transaction named from the DoorUnlockAll or DoorLockAll enum resource.
        If DatabaseState.CanConnect Then
            key = Comms.CreateDoorArmedStatusAllPackage(Me, UnlockAll)
            Dim transaction As New SystemTransaction(SystemTransactionType.Attempt, Utils.GetEnumResource(If(UnlockAll, Enums.PackageType.DoorUnlockAll, Enums.PackageType.DoorLockAll)), New List(Of Object)({Me}), DirectCast(Me.Parent, Site))
            transaction.Save()
        End If
        Return key
    End Function

    ''' <summary>
    ''' Normal requires CanArm, otherwise CanDisarm; a principal that is not a ValvivioPrincipal
    ''' gets Guid.Empty. Unlike DoorArmedStatusAll, it neither checks CanConnect nor records a
    ''' system transaction.
    ''' </summary>
    Function InputArmedStatusAll(ByVal Normal As Boolean) As Guid
        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then Return System.Guid.Empty

        If Normal Then
            If Not user.IsInRole("CanArm") Then Throw New SecurityException(Utils.GetResource("CanArm"))
        Else
            If Not user.IsInRole("CanDisarm") Then Throw New SecurityException(Utils.GetResource("CanDisarm"))
        End If

        Return Comms.CreateInputArmedStatusAllPackage(Me, Normal)

    End Function

    ''' <summary>
    ''' AllOn requires CanArm and off requires CanDisarm. A principal that is not a
    ''' ValvivioPrincipal gets Guid.Empty.
    ''' </summary>
    Function FlipAuxOutputRelayAll(ByVal AllOn As Boolean) As Guid
        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then Return System.Guid.Empty

        If AllOn Then
            If Not user.IsInRole("CanArm") Then Throw New SecurityException(Utils.GetResource("CanArm"))
        Else
            If Not user.IsInRole("CanDisarm") Then Throw New SecurityException(Utils.GetResource("CanDisarm"))
        End If

        ' There is no connection check and no system transaction here; the key comes straight from
        ' the Comms package.
        Return Comms.CreateAuxOutputFlipAllPackage(Me, AllOn)

    End Function

    ''' <summary>
    ''' Output is passed through to Comms unchanged. AllOn requires CanArm, off requires CanDisarm,
    ''' and a principal that is not a ValvivioPrincipal gets Guid.Empty.
    ''' </summary>
    Function IOCBToggleAll(ByVal Output As Boolean, ByVal AllOn As Boolean) As Guid
        Dim user As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If user Is Nothing Then Return System.Guid.Empty

        If AllOn Then
            If Not user.IsInRole("CanArm") Then Throw New SecurityException(Utils.GetResource("CanArm"))
        Else
            If Not user.IsInRole("CanDisarm") Then Throw New SecurityException(Utils.GetResource("CanDisarm"))
        End If

        Return Comms.CreateIOCBToggleAllPackage(Me, Output, AllOn)
    End Function

    ''' <summary>
    ''' The current principal must be a ValvivioPrincipal in the Master or Administrator role.
    ''' </summary>
    Overrides Sub PanelUpload(ByVal type As Enums.UploadType)
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            Throw New SecurityException
        End If

        ' Without a reachable database, no packages are queued, no attempt is recorded and no
        ' error is raised.
        If DatabaseState.CanConnect Then

            'Hardware settings
            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.HardwareSettingsUpload Then
                ' FullUpload covers the hardware, schedule and credential groups; each of the
                ' other three types selects exactly one group. An upload type that matches none of
                ' the groups still records the attempt.
                Comms.CreateNewPanelPasswordPackage(Me)
                Comms.CreateCallbackTimePackage(Me)

                Comms.CreateAntiPassbackPackage(Me)

                Comms.CreateAssignTZToReadersPackage(Me)
                Comms.CreateReaderPackage(Me)
                Comms.CreateAssignTZToDoorsPackage(Me)
                Comms.CreateDoorPackage(Me)
                Comms.CreateDoorAlarmsPackage(Me)
                Comms.CreateDualCustodyPackage(Me)

                Comms.CreateFPIGroupRangePackage(Me)

                ' KC2A, KC4A and KC8A get their own input, IOCB and output packages. Other types
                ' get the auxiliary input and output, time-zone assignment, IOCB timer and IOCB
                ' rule packages.
                If Me.PanelType = Enums.PanelType.KC2A OrElse Me.PanelType = Enums.PanelType.KC4A OrElse Me.PanelType = Enums.PanelType.KC8A Then
                    Comms.CreateSolusInputPackages(Me)
                    Comms.CreateSolusIOCBPackages(Me)
                    Comms.CreateSolusOutputPackage(Me)
                Else
                    Comms.CreateAuxInputPackage(Me)
                    Comms.CreateAssignTZToInputsPackage(Me)
                    Comms.CreateAuxOutputPackage(Me)
                    Comms.CreateAssignTZToOutputsPackage(Me)
                    Comms.CreateIOCBTimerPackage(Me)
                    Comms.CreateAssignTZToIOCBPackage(Me)
                    Comms.CreateIOCBRulePackage(Me)
                End If

                Comms.CreateFirmwareVersionPackage(Me)

                Comms.CreateIORuleDoorSettingsPackage(Me)
                Comms.CreateIORulePackage(Me)
                Comms.CreateACUDefaultOutputsPackage(Me)
                Comms.CreateInputAccessDeniedPackage(Me)
                Comms.CreateGroupAccessLevelPanelPackage(Me)
                Comms.CreateResetAntiPassbackTimePackage(Me)

                'Setup clock
                Comms.CreateSyncClock(Me)
                Comms.CreateRNIPChangePackage(Me)
            End If

            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.SchedulesUpload Then
                ' Time zones follow the same KC split; holidays are queued for every type.
                If Me.PanelType = Enums.PanelType.KC2A OrElse Me.PanelType = Enums.PanelType.KC4A OrElse Me.PanelType = Enums.PanelType.KC8A Then
                    Comms.CreateSolusTimeZonePackage(Me)
                Else
                    Comms.CreateTimeZonePanelPackage(Me)
                End If
                Comms.CreateHolidayPackage(Me)
            End If

            If type = Enums.UploadType.FullUpload Or type = Enums.UploadType.AllCredentialsUpload Then
                Comms.CreatePeopleAllPanelPackage(Me)
            End If

            'Create (but do not exec) system transaction in database
            Dim transaction As New SystemTransaction(SystemTransactionType.Attempt, Utils.GetEnumResource(type), New List(Of Object)({Me}), DirectCast(Me.Parent, Site))
            ' The attempt is recorded once per call, named from the upload type's enum resource.
            transaction.Save()

        End If
    End Sub

    ''' <summary>
    ''' Queues the clock package and records a "Sync Clock" attempt. Unlike PanelUpload, it checks
    ''' neither the role nor CanConnect. The function-name variable carries the key through to
    ''' Return.
    ''' </summary>
    Public Overrides Function SyncClock() As System.Guid
        SyncClock = Comms.CreateSyncClock(Me)

        Dim transaction As New SystemTransaction(SystemTransactionType.Attempt, "Sync Clock", New List(Of Object)({Me}), DirectCast(Me.Parent, Site))
        transaction.Save()

        Return SyncClock
    End Function

    Function RefreshDoorStatus() As Guid
        ' As in PanelUpload, the principal must be a ValvivioPrincipal. Each status refresh needs
        ' its own View role.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-DoorStatus") Then Throw New SecurityException

        Return Comms.CreateDoorStatusPackage(Me)
    End Function

    Function RefreshInputStatus() As Guid
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-InputStatus") Then Throw New SecurityException

        Return Comms.CreateInputStatusPackage(Me)
    End Function

    Function RefreshAuxiliaryOutputStatus() As Guid
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OutputStatus") Then Throw New SecurityException

        Return Comms.CreateAuxOutStatusPackage(Me)
    End Function

    Function RefreshIOCBInputStatus() As Guid
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-IOCBInputStatus") Then Throw New SecurityException

        Return Comms.CreateIOCBInputStatusPackage(Me)
    End Function

    Function RefreshIOCBOutputStatus() As Guid
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-IOCBOutputStatus") Then Throw New SecurityException

        Return Comms.CreateIOCBOutputStatusPackage(Me)
    End Function

    Sub RefreshTimeZoneStatusList()
        ' Does nothing if the time-zone status list was never created.
        If Not Me._timeZonesStatus Is Nothing Then Me._timeZonesStatus.RefreshStatus()
    End Sub
#End Region

#Region " Other Methods"
    ''' <summary>
    ''' Marks the ACU and its loaded children deleted in memory only; nothing reaches the database
    ''' until a save runs.
    ''' </summary>
    Private Sub DeleteACU()
        ' The door group access level rows that the site returns are kept for AcceptChanges.
        Me._dgalRows = DirectCast(Me.Parent, Site).DeleteDoorGroupAccessLevels(Me)
        If Not Me._auxiliaryOutputs Is Nothing Then
            Me._auxiliaryOutputs.DeleteAllItems()
        End If
        If Not Me._readers Is Nothing Then
            Me._readers.DeleteAllItems()
        End If
        If Not Me._doors Is Nothing Then
            Me._doors.DeleteAllItems()
        End If
        If Not Me._inputs Is Nothing Then
            Me._inputs.DeleteAllItems()
        End If
        If Not Me._timeZonesStatus Is Nothing Then
            Me._timeZonesStatus.DeleteAllItems()
        End If
        If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA200 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN Then
            ' IOCB rules are deleted before the IOCB points they were built from.
            If Not Me._iocbRules Is Nothing Then
                Me._iocbRules.DeleteAllItems()
            End If
            If Not Me._iocbInputs Is Nothing Then
                Me._iocbInputs.DeleteAllItems()
            End If
            If Not Me._iocbOutputs Is Nothing Then
                Me._iocbOutputs.DeleteAllItems()
            End If
        End If
        If Me.PanelType <> Enums.PanelType.CA100 AndAlso Me.PanelType <> Enums.PanelType.CA8WLS AndAlso Me.PanelType <> Enums.PanelType.CA150WLN AndAlso Not Me._ioRules Is Nothing Then
            Me._ioRules.DeleteAllItems()
        End If

        ' The ACU row is deleted before the anti-passback settings it references.
        DAL.ACU.Delete(Me._rowACU)

        If Not Me._antiPassback Is Nothing Then Me._antiPassback.Delete()

        ' The deletion record is created only once, so a repeated call keeps the first one.
        If Me._deletedSystemTransaction Is Nothing Then
            Me._deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, DirectCast(Me.Parent, Site), String.Empty, String.Empty)
        End If

        ' The base panel row is marked deleted last.
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Raises change notifications for every ACU property after the base ones. The four output
    ''' caches are cleared first, so bound readers resolve the outputs again from the current IDs.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()

        'Invalidate the child object
        Me._invalidCredentialOutput = Nothing
        Me._keypadDuressOutput = Nothing
        Me._powerFailureOutput = Nothing
        Me._tamperOutput = Nothing

        OnPropertyChanged(AntiPassbackSettingsEventArgs)
        OnPropertyChanged(GlobalIODoorAlarmTrippedEventArgs)
        OnPropertyChanged(GlobalIODoorHeldOpenEventArgs)
        OnPropertyChanged(InvalidCredentialOutputEventArgs)
        OnPropertyChanged(KeypadDuressOutputEventArgs)
        OnPropertyChanged(PowerFailureDelayEventArgs)
        OnPropertyChanged(PowerFailureOutputEventArgs)
        OnPropertyChanged(TamperOutputEventArgs)
        OnPropertyChanged(InputAccessDeniedEventArgs)
    End Sub

    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Marks the ACU modified, outside a refresh, for any property name that contains none of
        ' the listed substrings. Matching is by substring: a name such as "DoorStatus", or any
        ' name containing "J3", is ignored, while "Name" or "PowerFailureDelay" sets the flag.
        ' Because And and AndAlso are mixed, every Contains test runs before IsRefreshing is
        ' checked.
        If Not e.PropertyName.Contains("Status") And Not e.PropertyName.Contains("ActiveCardCount") And Not e.PropertyName.Contains("InactiveCardCount") And Not e.PropertyName.Contains("LastPolled") And Not e.PropertyName.Contains("CommsErrorCount") And Not e.PropertyName.Contains("FirmwareVersion") And Not e.PropertyName.Contains("J18") And Not e.PropertyName.Contains("J16") And Not e.PropertyName.Contains("J3") And Not e.PropertyName.Contains("PanelTime") And Not e.PropertyName.Contains("JumpersLastUpdated") And Not e.PropertyName.Contains("PCBBoardID") And Not e.PropertyName.Contains("PCBBoardRevision") And Not e.PropertyName.Contains("FPGACodeRevision") And Not e.PropertyName.Contains("IOCBTest") And Not e.PropertyName.Contains("MasterName") And Not e.PropertyName.Contains("DIPSwitch") And Not e.PropertyName.Contains("ModelType") AndAlso Not e.PropertyName.Contains("LastRefreshed") AndAlso Not e.PropertyName.Contains("SignalStrength") AndAlso Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso Not e.PropertyName.Contains("LockDownStatus") AndAlso Not e.PropertyName.Contains("NetworkStatus") AndAlso Not e.PropertyName.Contains("Dirty") AndAlso Not e.PropertyName.Contains("BatteryStatus") AndAlso Not e.PropertyName.Contains("BatteryVoltage") AndAlso Not Me.IsRefreshing Then Me._wasModified = True
    End Sub

    Private Sub CollectionWasChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        ' Collection changes from TimeZoneStatusList are ignored; any other collection change
        ' outside a refresh marks the ACU modified.
        If Not TypeOf (sender) Is TimeZoneStatusList AndAlso Not Me.IsRefreshing Then Me._wasModified = True
    End Sub

    ''' <summary>
    ''' Any child item change outside a refresh marks the ACU modified. When the sender is a reader
    ''' and no reader in the list has anti-passback enabled, the unsaved anti-passback edits are
    ''' rejected. Example: with four readers, turning off anti-passback on the last reader that had
    ''' it reverts the settings to their last accepted values.
    ''' </summary>
    Private Sub ItemWasChanged(ByVal sender As Object)
        If Not Me.IsRefreshing Then
            Me._wasModified = True
            If TypeOf sender Is Reader Then
                Dim apOn = False
                For Each rdr As Reader In Me._readers
                    If rdr.AntiPassback Then
                        apOn = True
                        Exit For
                    End If
                Next
                If Not apOn And Not Me._antiPassback Is Nothing Then Me.AntiPassbackSettings.RejectChanges()
            End If
        End If
    End Sub

    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        ' ACURemovedFromDatabase is shared by all ACUs, so only a row whose Panel_ID equals this
        ' panel's ID is handled. The old ACU row is removed from its table and replaced by the
        ' supplied row, and then the door list's AddModifiedReaderListsToDatabase is called.
        If Object.Equals(r.Item("Panel_ID"), Me.ID) Then
            Me._rowACU.Table.Rows.Remove(Me._rowACU)
            Me._rowACU = r
            If Not Me._doors Is Nothing Then
                Me._doors.AddModifiedReaderListsToDatabase()
            End If
        End If
    End Sub
#End Region

End Class
