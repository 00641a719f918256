' Wraps one data row that describes a rule tying a primary input IOCB, and optionally a secondary
' input joined by an input operator, to an output IOCB of an ACU. The row stores only IDs; the
' IOCB properties resolve those IDs against the parent's IOCBInputs or IOCBOutputs on first read
' and cache the objects in fields. Each setter checks its DataAnnotations attributes, records the
' old value in _propertyHistory, writes the row and raises PropertyChanged. Save writes the row
' through the DAL and builds a SystemTransaction from the history, which then stays pending until
' AcceptChanges or RejectChanges settles both the row and that transaction.
Imports System.ComponentModel.DataAnnotations

Public Class IOCBRule
   Inherits UniqueBase

#Region " Fields "
   Private _output As Valvivio.IOCB
   Private _primaryInput As Valvivio.IOCB
   Private _secondaryInput As Valvivio.IOCB
   ''' <summary>
   ''' Transaction written by the last Save; it is kept until AcceptChanges or RejectChanges, and a
   ''' later Save rejects it first, so at most one is pending.
   ''' </summary>
   Private _savedSystemTransaction As SystemTransaction = Nothing

#Region " Property Changed Event Args "
   ''' <summary>
   ''' Shared event args are reused for every notification of a property instead of being built on
   ''' each raise.
   ''' </summary>
   Protected Shared ReadOnly InputOperatorEventArgs As New System.ComponentModel.PropertyChangedEventArgs("InputOperator")
   Protected Shared ReadOnly ModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Mode")
   Protected Shared ReadOnly OutputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Output")
   Protected Shared ReadOnly PrimaryInputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("PrimaryInput")
   Protected Shared ReadOnly SecondaryInputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("SecondaryInput")
#End Region

#Region " Validation Contexts "
   ''' <summary>
   ''' Each context names the member whose attributes Validator.ValidateProperty checks; they are
   ''' held as Object and cast back in the setters.
   ''' </summary>
   Private InputOperatorValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "InputOperator"}
   Private ModeValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Mode"}
   Private OutputValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Output"}
   Private PrimaryInputValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PrimaryInput"}
   Private SecondaryInputValidationContext As Object = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "SecondaryInput"}
#End Region

#End Region

#Region " Constructors "
   Protected Friend Sub New(ByVal row As System.Data.DataRow, ByVal parent As ACU)
      MyBase.New(row, parent)
      ' Lets the DAL hand this instance a replacement row; see PerservedIOCBRuleRemoved.
      AddHandler Valvivio.DAL.IOCBRule.PerservedIOCBRuleRemoved, AddressOf PerservedIOCBRuleRemoved
   End Sub

   Protected Friend Sub New(ByVal primaryInput As Valvivio.IOCB, ByVal output As Valvivio.IOCB)
      ' The new row takes its parent from the primary input. Only Mode is set here; InputOperator
      ' and SecondaryInput are left to the getters' DBNull handling.
      MyBase.New(Valvivio.DAL.IOCBRule.Create(primaryInput, output), primaryInput.Parent)
      _row("PrimaryInput_ID") = primaryInput.ID
      _row("Output_ID") = output.ID
      _row("Mode") = Enums.IOCBRuleMode.NotUsed
   End Sub
#End Region

#Region " Properties "
   Public Overloads ReadOnly Property Parent() As ACU
      Get
         Return DirectCast(MyBase.Parent, ACU)
      End Get
   End Property

   <EnumDataType(GetType(Valvivio.Enums.InputOperator), ErrorMessageResourceName:="EnumInputOperator", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
   Public Property InputOperator() As Valvivio.Enums.InputOperator
      Get
         ' Reading a DBNull operator writes NotUsed into the row, so the getter itself can change
         ' the row.
         If IsDBNull(_row("InputOperator")) Then _row("InputOperator") = Enums.InputOperator.NotUsed
         Return DirectCast(_row("InputOperator"), Valvivio.Enums.InputOperator)
      End Get
      Set(ByVal value As Valvivio.Enums.InputOperator)
         Validator.ValidateProperty(value, DirectCast(InputOperatorValidationContext, ValidationContext))

         ' The old value is read through the getter before the row is overwritten, so history
         ' holds the previous operator.
         _propertyHistory.Add("InputOperator", InputOperator, Me)

         _row("InputOperator") = value
         ' NotUsed and Clear both drop the secondary input, but Clear is never stored: it is
         ' rewritten to NotUsed, so reading back after setting Clear gives NotUsed. Because the
         ' row already says NotUsed, the SecondaryInput setter does not call back into this
         ' setter.
         If value = Enums.InputOperator.NotUsed Then
            SecondaryInput = Nothing
            OnPropertyChanged(SecondaryInputEventArgs)
         ElseIf value = Enums.InputOperator.Clear Then
            _row("InputOperator") = Enums.InputOperator.NotUsed
            SecondaryInput = Nothing
            OnPropertyChanged(SecondaryInputEventArgs)
         End If

         OnPropertyChanged(InputOperatorEventArgs)
      End Set
   End Property

   <Required(ErrorMessageResourceName:="RequiredIOCBRuleMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
   <EnumDataType(GetType(Enums.IOCBRuleMode), ErrorMessageResourceName:="RequiredIOCBRuleMode", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
   Public Property Mode() As Valvivio.Enums.IOCBRuleMode
      Get
         If IsDBNull(_row("Mode")) Then _row("Mode") = Enums.IOCBRuleMode.NotUsed
         Return CType(_row("Mode"), Valvivio.Enums.IOCBRuleMode)
      End Get
      Set(ByVal value As Valvivio.Enums.IOCBRuleMode)
         Validator.ValidateProperty(value, DirectCast(ModeValidationContext, ValidationContext))

         _propertyHistory.Add("Mode", Mode, Me)

         _row("Mode") = value
         OnPropertyChanged(ModeEventArgs)
      End Set
   End Property

   <Required(ErrorMessageResourceName:="RequiredOutput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
   Public Property Output() As Valvivio.IOCB
      Get
         If _output Is Nothing Then
            ' Object.Equals compares the boxed IDs by value; if no output matches, Nothing is
            ' returned and the lookup runs again on the next read.
            _output = Parent.IOCBOutputs.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("Output_ID")))
         End If
         Return _output
      End Get
      Set(ByVal value As Valvivio.IOCB)
         Validator.ValidateProperty(value, DirectCast(OutputValidationContext, ValidationContext))
         ' Only IOCBs of type Input are rejected here; any other type is accepted as an output.
         If value.Type = Valvivio.Enums.IOCBType.Input Then
            Throw New ArgumentException(Utils.GetResource("SelectValidOutput"))
         End If

         ' History stores the previous output as text such as "(#3) Name", or an empty string when
         ' there was none.
         Dim outputNumber As String = String.Empty
         If Output IsNot Nothing Then outputNumber = String.Format("(#{0}) {1}", Output.Number, Output.Name)

         _propertyHistory.Add("Output", outputNumber, Me)

         If value Is Nothing Then
            _row("Output_ID") = DBNull.Value
         Else
            _row("Output_ID") = value.ID
         End If
         _output = value

         OnPropertyChanged(OutputEventArgs)
      End Set
   End Property

   <Required(ErrorMessageResourceName:="RequiredInput", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
   Public ReadOnly Property PrimaryInput() As Valvivio.IOCB
      Get
         ' Set only through the constructor's row, so this cache is never cleared, unlike the
         ' Output and SecondaryInput caches.
         If _primaryInput Is Nothing Then _primaryInput = Parent.IOCBInputs.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("PrimaryInput_ID")))
         Return _primaryInput
      End Get
   End Property

   Public Property SecondaryInput() As Valvivio.IOCB
      Get
         ' A DBNull column means no secondary input, so the lookup is skipped and Nothing is
         ' returned.
         If _secondaryInput Is Nothing AndAlso Not IsDBNull(_row("SecondaryInput_ID")) Then _secondaryInput = Parent.IOCBInputs.FirstOrDefault(Function(x) Object.Equals(x.ID, _row("SecondaryInput_ID")))
         Return _secondaryInput
      End Get
      Set(ByVal value As Valvivio.IOCB)
         Validator.ValidateProperty(value, DirectCast(SecondaryInputValidationContext, ValidationContext))
         ' Nothing is allowed and clears the secondary input; only an Undefined type is refused.
         If value IsNot Nothing AndAlso value.Type = Enums.IOCBType.Undefined Then
            Throw New ArgumentException(Utils.GetResource("SelectValidSecondaryInput"))
         End If
         _secondaryInput = value
         If _secondaryInput Is Nothing Then
            _row("SecondaryInput_ID") = DBNull.Value
         Else
            _row("SecondaryInput_ID") = _secondaryInput.ID
         End If

         ' InputOperator is raised as well because its error text in Item depends on whether a
         ' secondary input is set.
         OnPropertyChanged(InputOperatorEventArgs)
         OnPropertyChanged(SecondaryInputEventArgs)

         ' Clearing the secondary input while an operator is chosen resets the operator through
         ' its own setter, so that change also enters the history.
         If Me.InputOperator <> Enums.InputOperator.NotUsed AndAlso _secondaryInput Is Nothing Then
            Me.InputOperator = Enums.InputOperator.NotUsed
         ElseIf Me.InputOperator <> Enums.InputOperator.NotUsed AndAlso _secondaryInput Is Me.PrimaryInput Then
            Throw New ValidationException(Utils.GetResource("SelectSecondaryInputDifferentFromPrimary"))
         End If
      End Set
   End Property

   ''' <summary>
   ''' Returns error text for cross-field rules, empty when the property is fine. For example,
   ''' operator NotUsed with a secondary input gives SelectOperator; an operator with no secondary
   ''' input gives SelectSecondaryInput; a secondary equal to the primary gives
   ''' SelectSecondaryInputDifferentFromPrimary.
   ''' </summary>
   Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
      Get
         Dim result As String = String.Empty
         Select Case propertyName
            Case "InputOperator"
               If Me.InputOperator = Enums.InputOperator.NotUsed AndAlso Me.SecondaryInput IsNot Nothing Then result = Utils.GetResource("SelectOperator")
            Case "SecondaryInput"
               If Me.InputOperator <> Enums.InputOperator.NotUsed AndAlso Me.SecondaryInput Is Nothing Then
                  result = Utils.GetResource("SelectSecondaryInput")
               ElseIf Me.PrimaryInput IsNot Nothing AndAlso Me.SecondaryInput IsNot Nothing AndAlso Me.SecondaryInput Is Me.PrimaryInput Then
                  result = Utils.GetResource("SelectSecondaryInputDifferentFromPrimary")
               End If

            Case Else
               result = MyBase.Item(propertyName)
         End Select
         Return result
      End Get
   End Property

#End Region

#Region " Methods "

#Region " Save, Delete, etc. "
   Friend Overrides Sub PreSave()
      MyBase.PreSave()
      ' After the base work, the row is handed to the DAL's Add before it is saved.
      Valvivio.DAL.IOCBRule.Add(_row)
   End Sub

   Protected Friend Overrides Sub Delete()
      Valvivio.DAL.IOCBRule.Delete(_row)
   End Sub

   Protected Friend Overloads Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
      Dim ttype As New Valvivio.Enums.SystemTransactionType
      ' Nothing is written unless the object was modified. The transaction type follows the row
      ' state: Detached gives Created, Deleted gives Deleted, anything else Updated.
      If Me.WasModified Then
         If _row.RowState = DataRowState.Detached Then
            ttype = Valvivio.Enums.SystemTransactionType.Created
         ElseIf _row.RowState = DataRowState.Deleted Then
            ttype = Valvivio.Enums.SystemTransactionType.Deleted
         Else
            ttype = Valvivio.Enums.SystemTransactionType.Updated
         End If

         ' Deleted rows skip PreSave, so they are not added again before the DAL saves them.
         If _row.RowState <> DataRowState.Deleted Then PreSave()

         Valvivio.DAL.IOCBRule.Save(_row, transaction)

         ' A transaction left from an earlier Save in the same pending cycle is undone before a
         ' new one is built from the full history.
         If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

         If _propertyHistory.Count > 0 Then
            ' The rule's parent ACU has a Site as its own parent; the transaction is tied to that
            ' Site.
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(ttype, New List(Of Object) From {Me}, _propertyHistory, DirectCast(Me.Parent.Parent, Site))
            _savedSystemTransaction.Save(transaction)
         End If

      End If
   End Sub

   Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
      ' A row version newer than the highest one already known means the stored data moved on, so
      ' all property events are raised to refresh bindings.
      If Me.OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
   End Sub

   Friend Overridable Sub AcceptChanges()
      ' Row, history and pending transaction are committed together so a later Save starts from a
      ' clean history.
      Valvivio.DAL.IOCBRule.AcceptChanges(_row)

      _propertyHistory.Clear()
      If _savedSystemTransaction IsNot Nothing Then
         _savedSystemTransaction.AcceptChanges()
         _savedSystemTransaction = Nothing
      End If
   End Sub

   Public Overrides Sub RejectChanges()
      MyBase.RejectChanges()

      ' Dropping the caches makes the getters look up the IOCBs again from the restored IDs.
      _output = Nothing
      _secondaryInput = Nothing

      ' Events are raised only for an attached row that has an original version, since only then
      ' could the values have changed back.
      If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then RaisePropertyChangedEvents()

      _propertyHistory.Clear()
      If _savedSystemTransaction IsNot Nothing Then
         _savedSystemTransaction.RejectChanges()
         _savedSystemTransaction = Nothing
      End If
   End Sub
#End Region

   Protected Overrides Sub RaisePropertyChangedEvents()
      MyBase.RaisePropertyChangedEvents()
      OnPropertyChanged(InputOperatorEventArgs)
      OnPropertyChanged(ModeEventArgs)
      OnPropertyChanged(OutputEventArgs)
      OnPropertyChanged(PrimaryInputEventArgs)
      OnPropertyChanged(SecondaryInputEventArgs)
   End Sub


   Public Overrides Function Validate(ByVal validationErrors As System.Collections.Generic.List(Of Valvivio.ValvivioValidationError)) As Boolean
      Dim result As Boolean
      ' An unmodified rule passes without any checks.
      If Me.WasModified Then
         result = MyBase.Validate(validationErrors)

         ' Both cross-field errors are read from Item before either is added, and either one being
         ' non-empty makes the result False even if the base passed.
         Dim secondaryInputError As String = Me("SecondaryInput") ' grab this error string
         Dim inputOperatorError As String = Me("InputOperator") ' grab this error string

         If Not String.IsNullOrEmpty(inputOperatorError) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"InputOperator"}, inputOperatorError))
            result = False
         End If

         If Not String.IsNullOrEmpty(secondaryInputError) Then
            validationErrors.Add(New ValvivioValidationError(Me, {"SecondaryInput"}, secondaryInputError))
            result = False
         End If
      Else
         result = True
      End If

      Return result
   End Function

#Region " System.Object Overloads "
   Public Overrides Function ToString() As String
      ' Shown by its primary input's number and name, in the same "(#n) name" form used for the
      ' output history.
      Return String.Format("(#{0}) {1}", Me.PrimaryInput.Number, Me.PrimaryInput.Name)
   End Function
#End Region
#End Region

#Region " Handlers "
   Private Sub PerservedIOCBRuleRemoved(ByVal r As System.Data.DataRow)
      ' When the DAL reports a row with this rule's ID, the current row is removed from its table
      ' and the reported row becomes this object's row.
      If Object.Equals(r("ID"), Me.ID) Then
         _row.Table.Rows.Remove(_row)

         _row = r

      End If
   End Sub
#End Region

End Class
