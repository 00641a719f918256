' Wraps one input row of an ACU panel. Its properties read and write DataRow columns, record each
' old value in _propertyHistory and raise PropertyChanged. Save chooses a transaction type from
' the row state, runs PreSave, writes the row through DAL.Input and, if any history exists, saves
' a SystemTransaction built from it. AcceptChanges or RejectChanges then commits or drops the row
' changes, the history and that pending transaction together. Shunt and RevertToTimeZoneAssigned
' check the database connection and the caller's role, build a shunt package and log an attempt
' transaction.
Imports System.ComponentModel.DataAnnotations
Imports System.Security

Public Class Input
    Inherits Valvivio.TogglableDevice

#Region " Events "

    ''' <summary>
    ''' Shared, so every change notification for a property reuses one args object;
    ''' RaisePropertyChangedEvents raises both of these.
    ''' </summary>
    Protected Shared ReadOnly AssignedOutputEventArgs As New System.ComponentModel.PropertyChangedEventArgs("AssignedOutput")

    Protected Shared ReadOnly ModeEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Mode")

#End Region

#Region " Fields "

    ' this is populated by the code in the AssignedOutput Property and also set when the SystemTransaction is saved
    Private _assignedOutput As AuxiliaryOutput

    ''' <summary>
    ''' The transaction written by the last Save. It stays pending until AcceptChanges or
    ''' RejectChanges settles it, or until the next Save rejects it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Built once per instance; MemberName "Mode" makes Validator apply the Required and
    ''' EnumDataType attributes declared on Mode.
    ''' </summary>
    Private ModeValidationContext = New ValidationContext(Me) With {.MemberName = "Mode"}

#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps an existing row as it is; no defaults are written.
    ''' </summary>
    Protected Friend Sub New(row As DataRow, parent As ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Creates a new Input object with the specified parent.
    ''' </summary>
    Protected Friend Sub New(parent As ACU, number As UInteger)
        ' Fills defaults after the base creates the row. D2 pads the number to two digits, so
        ' number 7 gives the resource text followed by " # 07".
        MyBase.New(DAL.Input.Create, parent, number)
        _row("Name") = $"{GetResource("Input")} # {number:D2}"
        _row("Panel_ID") = parent.Id
        _row("Mode") = Enums.InputTimeZoneMode.TimeZoneToInput
    End Sub

#End Region

#Region " Properties "

    Public Property AssignedOutput As AuxiliaryOutput
        Get
            ' Resolves lazily from the parent's auxiliary outputs. First throws if no output has
            ' the stored id, and Equals compares the boxed ids by value.
            If _assignedOutput Is Nothing AndAlso Not IsDBNull(_row("AssignedOutput_ID")) Then
                _assignedOutput = Me.Parent.AuxiliaryOutputs.First(Function(x) Equals(x.Id, _row("AssignedOutput_ID")))
            End If
            Return _assignedOutput
        End Get
        Set(value As AuxiliaryOutput)
            ' Reads the getter before overwriting, so the history gets the old output, resolving
            ' it from the row if it was not cached yet.
            _propertyHistory.Add("AssignedOutput", AssignedOutput, Me, False, "", True, Nothing)
            _assignedOutput = value
            ' Nothing is stored as DBNull, which clears the link in the row.
            If _assignedOutput Is Nothing Then
                _row("AssignedOutput_ID") = DBNull.Value
            Else
                _row("AssignedOutput_ID") = _assignedOutput.Id
            End If
            OnPropertyChanged(AssignedOutputEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTimeZoneMode")>
    <EnumDataType(GetType(Enums.InputTimeZoneMode), ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTimeZoneMode")>
    Public Property Mode As Enums.InputTimeZoneMode
        Get
            ' Values of a deleted row can't be read, so a deleted row, like a DBNull column, gives
            ' 0.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Mode")), _row("Mode"), 0)
        End Get
        Set(Value As Enums.InputTimeZoneMode)
            ' Throws ValidationException before history or row are touched, so an undefined enum
            ' value leaves the object unchanged.
            Validator.ValidateProperty(Value, ModeValidationContext)
            _propertyHistory.Add("Mode", Mode, Me, False, "", True, Nothing)
            _row("Mode") = Value
            OnPropertyChanged(ModeEventArgs)
        End Set
    End Property

#End Region

#Region " Navigational properties "

    ''' <summary>
    ''' Shadows the base Parent with the ACU type; DirectCast throws if the base parent is not an
    ''' ACU.
    ''' </summary>
    Public Overloads ReadOnly Property Parent As Valvivio.ACU
        Get
            Return DirectCast(MyBase.Parent, Valvivio.ACU)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Per-property error text for binding; an empty string means no error.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty
            Select Case propertyName
                ' These names are never validated here.
                Case "AssignedOutput", "Parent"
                    'do nothing
                Case "Mode"
                    ' An ArgumentException raised while validating is swallowed, and the result
                    ' stays empty.
                    Try
                        ' Cross-field rule: InputToTimeZone mode needs a real assigned time zone.
                        ' VB And evaluates both sides.
                        If Mode = Enums.InputTimeZoneMode.InputToTimeZone And AssignedTimeZone = TimeZone.NotApplicable Then
                            Return GetDataValidationResource("InputToScheduleNA")
                        Else
                            'Don't forget about inherited validation
                            Dim results As New List(Of ValidationResult)
                            Dim vc As New ValidationContext(Me) With {.MemberName = propertyName}
                            ' Gets Mode's current value through TypeDescriptor and checks it
                            ' against the attributes, putting each message on its own line.
                            Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, results)
                            If results.Count > 0 Then
                                Dim sb As New System.Text.StringBuilder
                                For Each vr In results
                                    sb.AppendLine(vr.ErrorMessage)
                                Next
                                result = sb.ToString
                            End If
                        End If
                    Catch ex As ArgumentException
                    End Try
                Case Else
                    ' Any other name is left to the base checks.
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property

    ''' <summary>
    ''' Base work runs first, then the row is added through DAL.Input.
    ''' </summary>
    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.Input.Add(_row)
    End Sub

    ''' <summary>
    ''' The DAL deletion comes before the base Delete.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.Input.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Saves changes to the database
    ''' </summary>
    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        ' Detached means the row was never added, so it is Created. Deleted stays Deleted, and any
        ' other state is Updated.
        Dim objType As Enums.SystemTransactionType = Nothing

        If Me.WasModified Then
            If _row.RowState = DataRowState.Detached Then
                objType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                objType = Enums.SystemTransactionType.Deleted
            Else
                objType = Enums.SystemTransactionType.Updated
            End If

            ' PreSave adds the row through DAL.Input.Add, so a deleted row skips it.
            If _row.RowState <> DataRowState.Deleted Then PreSave()

            DAL.Input.Save(_row, transaction)

            'save row version
            Me.SaveStatusRow(transaction)

            ' A transaction from an earlier Save that was never accepted is rolled back, so only
            ' the newest one stays pending.
            If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

            If _propertyHistory.Count > 0 Then
                Dim o As New List(Of Object) From {Me}
                ' The site is the ACU's parent; DirectCast throws if it is not a Site.
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(objType, o, _propertyHistory, DirectCast(Me.Parent.Parent, Site), "", "")
                _savedSystemTransaction.Save(transaction)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Checks for changes from the dts - and merges those changes with any local ones (possible conflict - disregarded for now)
    ''' </summary>
    ''' <remarks>The original value stored in OriginalRowVersion is the 'last known external change'.</remarks>
    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Int64)
        MyBase.CheckForChanges(maxRowVersion)

        ' A row version above maxRowVersion means the row changed outside, so bindings are told to
        ' re-read every property.
        If Me.OriginalRowVersion > maxRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A detached row belongs to no table, so the DAL accept step is skipped.
        If _row.RowState <> DataRowState.Detached Then
            DAL.Input.AcceptChanges({_row})
        End If
        ' Clearing the history means the next Save records only later changes.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        'because it's so cheap to do, always set the private variable to null, 
        '  then call the overridable RaisePropertyChangedEvent method which will 
        '  hide the cost of rebuilding object properties if necessary.
        _assignedOutput = Nothing
        ' If the property is accessed by the UI framework, it will automatically find the new value.
        If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then RaisePropertyChangedEvents()
        ' Pending history and the saved transaction are discarded with the row changes.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Base properties first, then this class's two, so bound views re-read all of them.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(AssignedOutputEventArgs)
        OnPropertyChanged(ModeEventArgs)
    End Sub

    Public Function Shunt() As Guid
        Dim kg As Guid = Nothing
        ' Returns Guid.Empty without any role check when the database can't be reached.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return kg
        ' The role needed depends on the current state: an armed input needs CanDisarm, anything
        ' else needs CanArm. The principal must also be a ValvivioPrincipal.
        If CType(Me.ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
            'we are going to disarm
            If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") Then Throw New System.Security.SecurityException(GetResource("CanDisarm"))
        Else
            'we are going to arm
            If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") Then Throw New System.Security.SecurityException(GetResource("CanArm"))
        End If
        ' The package is built only after the role check passes. The transaction type follows the
        ' same armed test: Disarmed when armed, Armed otherwise.
        kg = CreateInputShuntPackage(Me)
        If CType(Me.ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
            'we are going to disarm
            Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Toggle Shunt Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
            st.Save()
        Else
            'we are arming
            Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Toggle Shunt Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
            st.Save()
        End If
        Return kg
    End Function

    Public Function RevertToTimeZoneAssigned() As Guid
        Dim kg As Guid = Nothing
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return kg
        ' Needs the CanRevertToSchedule role on a ValvivioPrincipal; otherwise throws before
        ' anything is sent.
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then Throw New SecurityException(GetResource("RevertToSchedule"))
        ' With no schedule, a disarmed input is armed. Every other case falls to the schedule
        ' lookup below.
        If Object.Equals(AssignedTimeZone, TimeZone.NotApplicable) And CInt(Me.ArmedStatus) = Enums.ArmedStatus.Disarmed Then
            kg = CreateInputShuntPackage(Me)
            Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
            st.Save()
        Else
            ' Finds the parent's status entry for the assigned time zone. If none matches, nothing
            ' is sent and Guid.Empty is returned.
            Dim tzs As Valvivio.TimeZoneStatus = Me.Parent.TimeZonesStatus.ToList.Find(Function(tz As Valvivio.TimeZoneStatus) tz.TimeZoneSetting.TimeZone.Id = Me.AssignedTimeZone.Id)
            If tzs IsNot Nothing Then
                ' Comparison binds tighter than And. Status with an armed input means disarm, no
                ' Status with a disarmed input means arm, and any other combination sends nothing.
                If tzs.Status And CInt(Me.ArmedStatus) = Valvivio.Enums.ArmedStatus.Armed Then
                    'need to disarm
                    kg = CreateInputShuntPackage(Me)
                    Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
                    st.Save()
                ElseIf Not tzs.Status And CInt(Me.ArmedStatus) = Valvivio.Enums.ArmedStatus.Disarmed Then
                    'need to arm
                    kg = CreateInputShuntPackage(Me)
                    Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
                    st.Save()
                End If
            End If
        End If
        ' Guid.Empty when no package was created.
        Return kg
    End Function

    ''' <summary>
    ''' Unmodified inputs skip validation. The result tests the whole list, so errors the caller
    ''' added earlier also make it False.
    ''' </summary>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If Me.WasModified Then
            MyBase.Validate(validationErrors)
            ' Reuses the indexer's Mode check; a multi-line message becomes one error entry.
            Dim ve As String = Me.Item("Mode")
            If Not String.IsNullOrEmpty(ve) Then validationErrors.Add(New ValvivioValidationError(Me, {"Mode"}, ve))

        End If

        Return validationErrors.Count = 0
    End Function

#End Region

End Class
