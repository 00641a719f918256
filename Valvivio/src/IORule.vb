' Links an input device on the rule's parent panel to an output device on an output panel that may
' differ, with a DataRow that holds only the IDs. The getters look up and cache the device and
' panel objects from those IDs on first read. The setters check the value, record the old value in
' the property history, write the new ID to the row and raise PropertyChanged. The Item indexer
' builds the per-property error text that Validate collects. OutputPanel must be set before
' Output, because the Output setter throws without a panel, and setting OutputPanel drops the
' cached output.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Text
Imports System.ComponentModel
Imports Valvivio.Enums
Imports System.Linq

Public Class IORule
    Inherits UniqueBase

#Region "Attributes"
    'Events
    Friend Event IORuleRejected(ByVal item As IORule)

    'local attributes
    Private _input As Device
    ''' <summary>
    ''' Cached output device, cleared whenever OutputPanel is set so that it is looked up again
    ''' against the new panel.
    ''' </summary>
    Private _output As Device
    Private _outputSite As Site
    ''' <summary>
    ''' Cached output panel; the OutputSite setter clears it without touching the row's
    ''' OutputPanel_ID.
    ''' </summary>
    Private _outputPanel As ACU

    ''' <summary>
    ''' Built once in each constructor and reused by the matching setter's
    ''' Validator.ValidateProperty call, so the setters' attribute checks depend on both
    ''' constructors filling them.
    ''' </summary>
    Private InputValidationContext
    Private OutputValidationContext
    Private OutputPanelValidationContext


    ''' <summary>
    ''' One instance per property name is shared by every IORule; the names must match the property
    ''' names for bound views to refresh.
    ''' </summary>
    Protected Shared ReadOnly InputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Input")
    Protected Shared ReadOnly OutputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Output")
    Protected Shared ReadOnly PanelEventArgs As New System.ComponentModel.PropertyChangedEventArgs("OutputPanel")
    Protected Shared ReadOnly OutputSiteEventArgs As New System.ComponentModel.PropertyChangedEventArgs("OutputSite")
#End Region

#Region "Properties"
    ''' <summary>
    ''' Gets the Input for the IO link
    ''' </summary>
    ''' <value></value>
    ''' <returns>Input Object</returns>
    ''' <remarks></remarks>
    <Required(ErrorMessageResourceName:="RequiredIORuleInput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Input() As Device
        Get
            ' Lookup order is the parent ACU's Doors, then Inputs, then IOCBInputs, and the first
            ' ID match wins. If a door and an input shared an ID, the door would be returned. With
            ' no match the cache stays Nothing, so the search runs again on the next read.
            If _input Is Nothing AndAlso Not IsDBNull(_row("Input_ID")) Then

                If CType(Parent, ACU).Doors IsNot Nothing Then
                    _input = CType(Parent, ACU).Doors.FirstOrDefault(Function(x) Equals(x.ID, _row("Input_ID")))
                End If

                If _input Is Nothing Then
                    If CType(Parent, ACU).Inputs IsNot Nothing Then
                        _input = CType(Parent, ACU).Inputs.FirstOrDefault(Function(x) Equals(x.ID, _row("Input_ID")))
                    End If

                    ' IOCB inputs are searched only when neither doors nor inputs matched.
                    If _input Is Nothing And Parent.IOCBInputs IsNot Nothing Then
                        _input = CType(Parent, ACU).IOCBInputs.FirstOrDefault(Function(x) Equals(x.ID, _row("Input_ID")))
                    End If

                End If
            End If
            Return _input
        End Get

        Set(ByVal value As Device)
            ' The Required attribute makes this throw a ValidationException for Nothing before the
            ' type checks below run.
            Validator.ValidateProperty(value, InputValidationContext)

            ' A value is accepted only if its type matches and it is in the parent's matching
            ' collection. For example, an IOCB whose Type is Output, or a door from another panel,
            ' is rejected.
            If (TypeOf (value) Is Door AndAlso Parent.Doors.Contains(value)) OrElse (TypeOf (value) Is Input AndAlso Parent.Inputs.Contains(value)) OrElse (TypeOf (value) Is IOCB AndAlso CType(value, IOCB).Type = IOCBType.Input AndAlso Parent.IOCBInputs.Contains(value)) Then
                ' The old value is read through the getter before it is overwritten, and the
                ' override callback formats it for the history text.
                _propertyHistory.Add("Input", Input, Me, False, String.Empty, True, New PropertyHistory.PropertyToStringOverride(AddressOf Me.PropertyToStringOverride))
                'make the change

                _input = value
                ' The row keeps only the ID, and the object itself lives in _input.
                _row("Input_ID") = _input.ID

                OnPropertyChanged(InputEventArgs)
            Else
                Throw New System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("SelectValidInputType"))
            End If
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredIORuleOutput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property Output() As Device
        Get
            ' Output can only be resolved through a panel: first that panel's auxiliary outputs,
            ' then its IOCB outputs.
            If _output Is Nothing AndAlso Not IsDBNull(_row("Output_ID")) AndAlso OutputPanel IsNot Nothing Then
                _output = OutputPanel.AuxiliaryOutputs.FirstOrDefault(Function(x) Equals(x.ID, _row("Output_ID")))
                If _output Is Nothing And OutputPanel.IOCBOutputs IsNot Nothing Then
                    _output = OutputPanel.IOCBOutputs.FirstOrDefault(Function(x) Equals(x.ID, _row("Output_ID")))
                End If
            End If
            Return _output
        End Get
        Set(ByVal value As Device)
            Validator.ValidateProperty(value, OutputValidationContext)
            ' A missing panel raises ArgumentException rather than ValidationException, and the
            ' Item indexer swallows that type.
            If OutputPanel Is Nothing Then
                Throw New ArgumentException(Utils.GetResource("SelectACUBeforeIOOutput"))
            Else
                ' The OutputPanel read just above filled _outputPanel, so the field can be used
                ' directly here.
                If TypeOf (value) Is AuxiliaryOutput Then
                    If Not _outputPanel.AuxiliaryOutputs.Contains(value) Then
                        Throw New System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("OutputDoesNotBelongToACU"))
                    End If
                ElseIf (TypeOf (value) Is IOCB AndAlso CType(value, IOCB).Type = IOCBType.Output) Then
                    If Not _outputPanel.IOCBOutputs.Contains(value) Then
                        Throw New System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("OutputDoesNotBelongToACU"))
                    End If
                Else
                    Throw New System.ComponentModel.DataAnnotations.ValidationException(Utils.GetResource("SelectValidOutputType"))
                End If

                ' History is written only after every check has passed, so a rejected value leaves
                ' no entry.
                _propertyHistory.Add("Output", Output, Me, False, String.Empty, True, New PropertyHistory.PropertyToStringOverride(AddressOf Me.PropertyToStringOverride))
                'make the change
                _output = value
                _row("Output_ID") = _output.ID

                OnPropertyChanged(OutputEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or Sets which Site the Output rule should operate.  This allows us to prevent someone from selecting an I/O at the wrong Site.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property OutputSite() As Site
        Get
            ' The site is not stored in the row; when not set, it comes from the output panel's
            ' parent.
            If _outputSite Is Nothing AndAlso OutputPanel IsNot Nothing Then
                _outputSite = OutputPanel.Parent
            End If

            Return _outputSite
        End Get
        Set(ByVal Value As Site)
            _outputSite = Value
            ' Only the cached panel is dropped. The row's OutputPanel_ID stays, so the next
            ' OutputPanel read finds the panel again from the row.
            _outputPanel = Nothing
            OnPropertyChanged(OutputSiteEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceName:="RequiredIORuleOutputPanel", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))> _
    Public Property OutputPanel() As ACU
        Get
            If _outputPanel Is Nothing AndAlso Not IsDBNull(_row("OutputPanel_ID")) Then
                ' The panel is searched across every panel of every site of the current thread
                ' principal, which must be a ValvivioPrincipal. A panel outside those sites
                ' leaves OutputPanel Nothing.
                _outputPanel = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.SelectMany(Function(s) s.Panels).FirstOrDefault(Function(p) Equals(p.ID, _row("OutputPanel_ID")))
            End If

            Return _outputPanel
        End Get
        Set(ByVal value As ACU)
            Validator.ValidateProperty(value, OutputPanelValidationContext)
            If value Is Nothing Then
                Throw New ValidationException(Utils.GetResource("SelectACU"))
            Else
                ' Unlike Input and Output, no formatting callback is passed, so the panel history
                ' uses the default text.
                _propertyHistory.Add("OutputPanel", OutputPanel, Me, False, "", True, Nothing)
                'make the change
                _outputPanel = value
                _row("OutputPanel_ID") = _outputPanel.ID

                ' Output_ID stays in the row. If that ID also exists among the new panel's
                ' outputs, the next Output read returns that device; otherwise it returns Nothing.
                _output = Nothing

                ' Output is raised too because its resolved value may have changed with the panel.
                OnPropertyChanged(PanelEventArgs)
                OnPropertyChanged(OutputEventArgs)
            End If
        End Set
    End Property
#End Region

#Region "Methods"

    ''' <summary>
    ''' Per-property error text. For Input, OutputPanel and Output, attribute validation runs first
    ''' and its messages are returned one per line. When it gives none, explicit checks run instead.
    ''' Any other name is passed to the base class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim msg As String = String.Empty

            Select Case propertyName
                Case "Input", "OutputPanel", "Output"
                    Try
                        Dim results As New List(Of ValidationResult)()
                        Dim context As New ValidationContext(Me, Nothing, Nothing)
                        context.MemberName = propertyName

                        ' CallByName goes through the getter, so lazy resolution from the row
                        ' happens before validation.
                        Validator.TryValidateProperty(CallByName(Me, propertyName, CallType.Get), context, results)
                        If results.Count > 0 Then
                            Dim errorBuilder = New StringBuilder()
                            For Each errorResult In results
                                errorBuilder.AppendLine(errorResult.ErrorMessage)
                            Next
                            msg = errorBuilder.ToString()
                        End If
                    Catch argEx As ArgumentException
                    End Try

                    ' Fallback checks return a single resource message. For example, an Output
                    ' that is no longer in its panel's AuxiliaryOutputs gives
                    ' OutputDoesNotBelongToACU. When every check passes, the empty msg is
                    ' returned.
                    If String.IsNullOrEmpty(msg) Then
                        Select Case propertyName
                            Case "Input"
                                If Input Is Nothing Then
                                    Return Utils.GetResource("SelectInput")
                                End If
                            Case "OutputPanel"
                                If OutputPanel Is Nothing Then
                                    Return Utils.GetResource("SelectOutputPanel")
                                End If
                            Case "Output"
                                If Output Is Nothing Then
                                    Return Utils.GetResource("SelectOutput")
                                ElseIf Not OutputPanel Is Nothing Then
                                    If TypeOf (Output) Is AuxiliaryOutput Then
                                        If Not _outputPanel.AuxiliaryOutputs.Contains(Output) Then
                                            Return Utils.GetResource("OutputDoesNotBelongToACU")
                                        End If
                                    ElseIf (TypeOf (Output) Is IOCB AndAlso CType(Output, IOCB).Type = IOCBType.Output) Then
                                        If Not _outputPanel.IOCBOutputs.Contains(Output) Then
                                            Return Utils.GetResource("OutputDoesNotBelongToACU")
                                        End If
                                    Else
                                        Return Utils.GetResource("SelectValidOutputType")
                                    End If
                                End If
                        End Select
                    Else
                        Return msg
                    End If

                Case Else
                    msg = MyBase.Item(propertyName)
            End Select

            Return msg
        End Get
    End Property

    ''' <summary>
    ''' Wraps an existing row with the given panel as parent, and subscribes to the shared removal
    ''' notification.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal panel As ACU)
        MyBase.New(row, panel)

        InputValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Input"}
        OutputValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Output"}
        OutputPanelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OutputPanel"}


        AddHandler Valvivio.DAL.IORule.ModifiedIORuleRemoved, AddressOf ModifiedRowDeleted
    End Sub

    Protected Friend Sub New(ByVal parent As ACU)
        ' A new rule gets a fresh row from DAL.IORule.Create and is tied to its parent through
        ' Panel_ID.
        MyBase.New(DAL.IORule.Create, parent)

        InputValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Input"}
        OutputValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Output"}
        OutputPanelValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OutputPanel"}

        _row("Panel_ID") = parent.ID

        AddHandler Valvivio.DAL.IORule.ModifiedIORuleRemoved, AddressOf ModifiedRowDeleted
    End Sub

    ''' <summary>
    ''' The base PreSave runs before the row is handed to DAL.IORule.Add.
    ''' </summary>
    Public Sub PreSave()
        MyBase.PreSave()
        DAL.IORule.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.IORule.Delete(_row)
    End Sub

    ''' <summary>
    ''' Nothing is written unless the rule was modified. Deleted rows skip PreSave so they are not
    ''' added again before DAL.IORule.Save runs inside the caller's transaction.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        If WasModified Then
            If _row.RowState <> DataRowState.Deleted Then
                PreSave()
            End If

            DAL.IORule.Save(_row, transaction)
        End If
    End Sub

    ''' <summary>
    ''' Once the row's changes are accepted, the recorded history no longer applies and is cleared.
    ''' </summary>
    Public Sub AcceptChanges()
        DAL.IORule.AcceptChanges(_row)
        _propertyHistory.Clear()
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Bound views are refreshed when the row's original version is newer than the given
        ' maximum. For example, 12 against 10 raises the events, but 10 against 10 does not.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' An unchanged row only has its history cleared. A row that is already detached raises
    ''' IORuleRejected so its owner can drop it. Otherwise the base rejects the changes and the
    ''' caches are cleared so the getters read the restored IDs. If rejecting detached the row, as
    ''' with a newly added rule, IORuleRejected is raised; otherwise all four change events are
    ''' raised.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()

                _input = Nothing
                _output = Nothing
                _outputPanel = Nothing

                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent IORuleRejected(Me)
                Else
                    RaisePropertyChangedEvents()
                End If
            Else
                RaiseEvent IORuleRejected(Me)
            End If
        End If

        _propertyHistory.Clear()
    End Sub

    ''' <summary>
    ''' Raises change events for all four link properties on top of the base properties.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(InputEventArgs)
        OnPropertyChanged(OutputEventArgs)
        OnPropertyChanged(PanelEventArgs)
        OnPropertyChanged(OutputSiteEventArgs)
    End Sub

    ''' <summary>
    ''' An unmodified rule is valid without adding anything to the list. Otherwise the base result
    ''' is kept, and each non-empty Item message adds one error under its property name and makes
    ''' the result False.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of ValvivioValidationError)) As Boolean
        If WasModified Then
            Dim valid As Boolean = MyBase.Validate(validationErrors)
            Dim InputError As String = Me.Item("Input")
            Dim OutputSiteError As String = Me.Item("OutputPanel")
            Dim OutputError As String = Me.Item("Output")

            If Not String.IsNullOrEmpty(InputError) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Input"}, InputError))
                valid = False
            End If
            If Not String.IsNullOrEmpty(OutputSiteError) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"OutputPanel"}, OutputSiteError))
                valid = False
            End If
            If Not String.IsNullOrEmpty(OutputError) Then
                validationErrors.Add(New ValvivioValidationError(Me, {"Output"}, OutputError))
                valid = False
            End If

            Return valid
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' The text is built from whichever ends are known. A Door numbered 3 gives "Input: [Door #3] "
    ''' followed by its ToString, then the output part, all inside "Global I/O Rule (" ... ")" plus
    ''' a line break.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim bldr As New StringBuilder

        bldr.Append("Global I/O Rule (")
        If Input IsNot Nothing Then
            bldr.Append(String.Format("{0}: {1}, ", "Controller", Input.Parent.ToString))
            bldr.Append(String.Format("{0}: [{3} #{1}] {2}, ", "Input", Input.Number.ToString, Input.ToString, Input.GetType.Name))
        Else
            bldr.Append("Input for the rule is unknown. ")
        End If
        If Output IsNot Nothing Then
            bldr.Append(String.Format("{0}: {1}, ", "Output Controller", Output.Parent.ToString))
            bldr.Append(String.Format("{0}: [{3} #{1}] {2}", "Output", Output.Number.ToString, Output.ToString, Output.GetType.Name))
        Else
            bldr.Append("Output for the rule is unknown.")
        End If

        bldr.AppendLine(")")

        Return bldr.ToString
    End Function

    ''' <summary>
    ''' The DAL event reaches every subscribed rule, and the ID comparison keeps only the matching
    ''' one. That rule removes its current row from the table and takes the removed row in its
    ''' place.
    ''' </summary>
    Private Sub ModifiedRowDeleted(ByVal r As DataRow)
        If Equals(r("ID"), ID) Then
            'remove the row from the table
            _row.Table.Rows.Remove(_row)
            'set the _row member variable to the deleted row
            _row = r
        End If
    End Sub

    ''' <summary>
    ''' Formatting callback for history entries. Any name other than "Input" is treated as Output.
    ''' The old value comes from the first history entry for that property, and with no entry the
    ''' result is empty. For an IOCB the enum Type is appended to the class name: an IOCB of Type
    ''' Input, number 4, named X gives "(IOCBInput #4) X". A non-IOCB value gives, for example,
    ''' "(Door #2) Name". The current-value branches do not add the IOCB type.
    ''' </summary>
    Friend Function PropertyToStringOverride(ByVal propertyName As String, ByVal retrieveOldValue As Boolean) As String
        Dim result As String = ""

        If propertyName = "Input" Then
            If retrieveOldValue Then
                Dim history As PropertyHistory = _propertyHistory.FirstOrDefault(Function(x) x.PropertyName = "Input")
                If history IsNot Nothing Then
                    Dim oldValue As Object = history.OldValue
                    If oldValue IsNot Nothing AndAlso Not TypeOf (oldValue) Is IOCB Then
                        result = String.Format("({0} #{1}) {2}", oldValue.GetType.Name, CType(oldValue, Device).Number, CType(oldValue, Device).Name)
                    ElseIf oldValue IsNot Nothing AndAlso TypeOf (oldValue) Is IOCB Then
                        result = String.Format("({0}{3} #{1}) {2}", oldValue.GetType.Name, CType(oldValue, Device).Number, CType(oldValue, Device).Name, CType(oldValue, IOCB).Type.ToString)
                    Else
                        result = String.Empty
                    End If
                End If
            Else
                result = String.Format("({0} #{1}) {2}", Input.GetType.Name, Input.Number, Input.Name)
            End If
        Else
            If retrieveOldValue Then
                Dim history As PropertyHistory = _propertyHistory.FirstOrDefault(Function(x) x.PropertyName = "Output")
                If history IsNot Nothing Then
                    Dim oldValue As Object = history.OldValue
                    If oldValue IsNot Nothing AndAlso Not TypeOf (oldValue) Is IOCB Then
                        result = String.Format("({0} #{1}) {2}", oldValue.GetType.Name, CType(oldValue, Device).Number, CType(oldValue, Device).Name)
                    ElseIf oldValue IsNot Nothing AndAlso TypeOf (oldValue) Is IOCB Then
                        result = String.Format("({0}{3} #{1}) {2}", oldValue.GetType.Name, CType(oldValue, Device).Number, CType(oldValue, Device).Name, CType(oldValue, IOCB).Type.ToString)
                    Else
                        result = String.Empty
                    End If
                End If
            Else
                result = String.Format("({0} #{1}) {2}", Output.GetType.Name, Output.Number, Output.Name)
            End If
        End If

        Return result
    End Function
#End Region

End Class
