Option Explicit On
Option Strict Off

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data
Imports System.Data.Common
Imports System.Security
Imports System.Threading

Public Class AuxiliaryOutput
  Inherits TogglableDevice

#Region "Members"

  Private _savedSystemTransaction As SystemTransaction = Nothing

#End Region

#Region "Properties"

#Region "OffName"

  ''' <summary>
  ''' OffName is required and at most 50 characters. The setter throws ValidationException before
  ''' anything is recorded.
  ''' </summary>
  <Required(ErrorMessageResourceName:="RequiredOffName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation)),
   StringLength(50, ErrorMessageResourceName:="LengthOffName", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
  Public Property OffName As String
    Get
      ' ToString turns a DBNull value into an empty string.
      Return _row("OffName").ToString()
    End Get
    Set
      Validator.ValidateProperty(Value, OffNameValidationContext)

      _propertyHistory.Add("OffName", OffName, Me, False, "", True, Nothing)
      _row("OffName") = Value

      OnPropertyChanged(OffNameEventArgs)
    End Set
  End Property

  Protected Shared ReadOnly OffNameEventArgs As New PropertyChangedEventArgs("OffName")
  Private OffNameValidationContext As Object

#End Region '"OffName"

  Public Overloads ReadOnly Property Parent As ACU
    Get
      Return CType(MyBase.Parent, ACU)
    End Get
  End Property

#End Region '"Properties"

#Region "Indexer"

  Public Overrides ReadOnly Property Item(propertyName As String) As String
    Get
      ' Initialize the error message.
      Dim result As String = String.Empty

      ' Validate the property and set the error message.
      Select Case propertyName
        Case "OffName"
          Try
            Dim validationResults As New List(Of System.ComponentModel.DataAnnotations.ValidationResult)
            Dim context As New ValidationContext(Me, Nothing, Nothing)
            context.MemberName = propertyName
            Validator.TryValidateProperty(OffName, context, validationResults)
            If validationResults.Count > 0 Then
              Dim validationMessage As New Text.StringBuilder
              For Each vr As System.ComponentModel.DataAnnotations.ValidationResult In validationResults
                validationMessage.AppendLine(vr.ErrorMessage)
              Next
              result = validationMessage.ToString()
            End If
          Catch ex As ArgumentException
            ' Validator.ValidateProperty throws ArgumentException
            ' when value is not in range
            ' eventually the setter is going to throw an exception which will be handled
            ' gracefully
          End Try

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
  ''' Creates an existing Auxiliary Output
  ''' </summary>
  Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ACU)
    MyBase.New(row, parent)
    OffNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OffName"}

  End Sub

  ''' <summary>
  ''' Creates a new Auxiliary Output
  ''' </summary>
  Protected Friend Sub New(ByVal parent As ACU, ByVal number As UInteger)
    ' CInt throws OverflowException for a number above Integer.MaxValue.
    MyBase.New(DAL.AuxiliaryOutput.Create, parent, CInt(number))
    OffNameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "OffName"}

    ' Set the default values.
    _row("Name") = String.Format("{0} # {1:D2}", GetResource("AuxiliaryOutputOn"), number)
    _row("Panel_ID") = parent.ID
    ' Names pad the number to at least two digits: output 3 becomes "# 03", while 123 stays "#
    ' 123".
    _row("OffName") = String.Format("{0} # {1:D2}", GetResource("AuxiliaryOutputOff"), number)
  End Sub

#End Region '"Constructors"

#Region "Methods"

#Region "Friend (Classic BCL)"

  ''' <summary>
  ''' Shadows, not Overrides, so the base class never calls this version. Only Save here does, and
  ''' only for rows not being deleted.
  ''' </summary>
  Protected Shadows Sub PreSave()
    MyBase.PreSave()
    DAL.AuxiliaryOutput.Add(_row)

  End Sub

  Protected Friend Overrides Sub Delete()
    DAL.AuxiliaryOutput.Delete(_row)
    MyBase.Delete()
  End Sub

  Protected Friend Sub Save(ByVal transaction As DbTransaction)
    ' Any system transaction from an earlier unaccepted save is rejected before a new one can be
    ' made.
    If WasModified Then

      ' Clear any saved transaction.
      If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

      ' Get the SystemTransactionType that will be used.
      Dim systemTransactionType As Enums.SystemTransactionType = Nothing
      ' Only a Detached row counts as created here.
      If _row.RowState = DataRowState.Detached Then
        systemTransactionType = Enums.SystemTransactionType.Created
      ElseIf _row.RowState = DataRowState.Deleted Then
        systemTransactionType = Enums.SystemTransactionType.Deleted
      Else
        systemTransactionType = Enums.SystemTransactionType.Updated
      End If


      ' Save the auxiliary output to the database.
      If _row.RowState <> DataRowState.Deleted Then
        ' Ensure the pre save method is called before the row gets saved.
        PreSave()
      End If

      ' The status row is saved after the output row, in the same transaction.
      DAL.AuxiliaryOutput.Save(_row, transaction)

      ' Save the status row.
      SaveStatusRow(transaction)


      If _propertyHistory.Count > 0 Then
        ' Create the system transaction.
        _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(
          systemTransactionType,
          New List(Of Object) From {Me},
          _propertyHistory,
          CType(Parent.Parent, Site),
          "",
          "")
        _savedSystemTransaction.Save(transaction)
      End If

    End If
  End Sub

  Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
    ' Check the base device.
    MyBase.CheckForChanges(maxRowVersion)

    ' Check this auxiliary output.
    If OriginalRowVersion > maxRowVersion Then

      ' Raise the changed events.
      RaisePropertyChangedEvents()
    End If
  End Sub

  Friend Overrides Sub AcceptChanges()
    ' Accept the base auxiliary output.
    MyBase.AcceptChanges()

    ' Accept this auxiliary output.
    If _row.RowState <> DataRowState.Detached Then
      ' A Detached row has nothing in the table to accept.
      DAL.AuxiliaryOutput.AcceptChanges(_row)
    End If

    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.AcceptChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub

  Public Overrides Sub RejectChanges()
    ' Reject the base auxiliary output changes.
    MyBase.RejectChanges()

    ' You need to raise the property changed events before
    ' rejecting the row changes for the table. RejectChanges causes
    ' all updated data to be reset to the original data automatically.
    ' i.e. it loses the updated data and therefore the events will never
    ' get raised.
    RaisePropertyChangedEvents()

    ' Reject this auxiliary output changes.

    _propertyHistory.Clear()
    If _savedSystemTransaction IsNot Nothing Then
      _savedSystemTransaction.RejectChanges()
      _savedSystemTransaction = Nothing
    End If
  End Sub


#End Region '"Friend (Classic BCL)"

#Region "Protected (Classic BCL)"

  Protected Overrides Sub RaisePropertyChangedEvents()
    ' Auxiliary Output.
    MyBase.RaisePropertyChangedEvents()
    OnPropertyChanged(OffNameEventArgs)

  End Sub

#End Region

#Region "Public (Classic BCL)"
  Public Function FlipRelay() As Guid
    Dim flipRelayID = Guid.Empty
    ' Without a database connection, no package is sent and Guid.Empty is returned.
    If Not DAL.DatabaseState.CanConnect Then
      Return flipRelayID
    End If

    ' The role needed depends on the current state. Disarming an armed output requires CanDisarm,
    ' anything else requires CanArm, and any other principal type is refused.
    If CType(ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
      Not Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
        Throw New Security.SecurityException(GetResource("CanDisarm"))
      End If
    Else
      If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
      Not Thread.CurrentPrincipal.IsInRole("CanArm") Then
        Throw New Security.SecurityException(GetResource("CanArm"))
      End If
    End If

    flipRelayID = Comms.CreateAuxOutputFlipRelayPackage(Me)
    If CType(ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
      ' The transaction records the intended new state, Disarmed from Armed, not a confirmed
      ' change. It is saved outside any caller transaction.
      Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Flip Relay Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
      st.Save()
    Else
      Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Flip Relay Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
      st.Save()
    End If
    Return flipRelayID
  End Function

  Public Function RevertToTimeZoneAssigned() As Guid

    Dim flipRelayID = Guid.Empty
    If Not DAL.DatabaseState.CanConnect Then
      Return flipRelayID
    End If

    If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then
      Throw New Security.SecurityException(GetResource("RevertToSchedule"))
    End If

    ' With no schedule assigned, only a disarmed output is switched, and Armed is recorded.
    If Equals(AssignedTimeZone, TimeZone.NotApplicable) And ArmedStatus = Enums.ArmedStatus.Disarmed Then
      flipRelayID = Comms.CreateAuxOutputFlipRelayPackage(Me)
      Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
      st.Save()
    Else
      'Check to see if it is in our timezones
      Dim statusOfTimeZone = Me.Parent.TimeZonesStatus.ToList.Find(Function(tz) tz.TimeZoneSetting.TimeZone.ID = Me.AssignedTimeZone.ID)

      ' If the assigned zone is not among the ACU's time zone statuses, no package is created and
      ' Guid.Empty is returned.
      If Not (statusOfTimeZone Is Nothing) Then
        ' A package is sent only when the zone status and armed state differ as tested here.
        ' Otherwise nothing is sent.
        If (statusOfTimeZone.Status = True) AndAlso (Me.ArmedStatus <> Enums.ArmedStatus.Armed) Then
          flipRelayID = Comms.CreateAuxOutputFlipRelayPackage(Me)
          Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
          st.Save()
        ElseIf (statusOfTimeZone.Status = False) AndAlso (Me.ArmedStatus <> Enums.ArmedStatus.Disarmed) Then
          flipRelayID = Comms.CreateAuxOutputFlipRelayPackage(Me)
          Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, CType(Parent.Parent, Site), "", Nothing)
          st.Save()
        End If

      End If

    End If

    ' Guid.Empty means no package was created.
    Return flipRelayID
  End Function

#End Region '"Public (Classic BCL)"

#End Region '"Methods"

End Class
