' Wraps one DataRow for an IOCB that belongs to an ACU, exposing a validated Timer and a read-only
' Type and saving through DAL.IOCB. New instances get their type, panel id, a generated name and a
' timer of 5. The Timer setter validates the value, records the old one in _propertyHistory and
' raises a change notification. Save turns that history into a SystemTransaction, which
' AcceptChanges or RejectChanges later commits or rolls back. Pulse, Toggle and
' RevertToTimeZoneAssigned check connectivity and the caller's role, build a command package and
' log a SystemTransaction, returning an empty Guid when the database cannot be reached.
Imports System.ComponentModel.DataAnnotations

Public Class IOCB
    Inherits Valvivio.TogglableDevice

#Region " Events "

    Private Event ItemWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)

    ''' <summary>
    ''' One shared instance is reused for every Timer notification instead of allocating new args on
    ''' each change.
    ''' </summary>
    Protected Shared ReadOnly TimerEventArgs As New System.ComponentModel.PropertyChangedEventArgs("Timer")

#End Region

#Region " Constants "

    Public Const MaxIOCBPoints As Integer = 64
    Public Const MaxSolusIOCBPoints As Integer = 16

#End Region

#Region " Fields "

    ''' <summary>
    ''' Holds the audit transaction made by the last Save until AcceptChanges or RejectChanges
    ''' resolves it.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Reused by the Timer setter so Validator checks only the attributes on Timer.
    ''' </summary>
    Private TimerValidationContext = New ValidationContext(Me) With {.MemberName = "Timer"}

#End Region

#Region " Constructors "

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Valvivio.ACU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Create a new IOCB and assign the specified parent.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Valvivio.ACU, number As UInteger, type As Valvivio.Enums.IOCBType)
        ' Save treats a Detached row as Created, which is the state a fresh row is in until it is
        ' stored.
        MyBase.New(DAL.IOCB.Create, parent, number)
        _row("Type") = type
        _row("Panel_ID") = parent.Id
        ' typeName stays empty for any type other than Output or Input, which leaves a double
        ' space in the generated name.
        Dim typeName As String = ""
        Select Case type
            Case Enums.IOCBType.Output
                typeName = GetResource("Output")
            Case Enums.IOCBType.Input
                typeName = GetResource("Input")
        End Select
        ' The D2 format pads to at least two digits: number 7 gives "# 07", while 123 stays "#
        ' 123".
        _row("Name") = $"{GetResource("IOCB")} {typeName} # {number:D2}"
        ' The default of 5 lies inside the 0 to 240 range enforced on Timer.
        _row("Timer") = 5
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' These attributes are checked both by the setter, which throws, and by the Item indexer,
    ''' which reports the message text.
    ''' </summary>
    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTimer")>
    <Range(0, 240, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredTimer")>
    Public Property Timer As Integer
        Get
            ' A Deleted row or a DBNull value reads as 0; reading a deleted row's current value
            ' would otherwise throw.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Timer")), _row("Timer"), 0)
        End Get
        Set(Value As Integer)
            ' ValidateProperty throws before any state changes, so an out-of-range value leaves
            ' the row and the history untouched.
            Validator.ValidateProperty(Value, TimerValidationContext)
            ' The getter is read before the row is overwritten, so the history receives the
            ' previous Timer value.
            _propertyHistory.Add("Timer", Timer, Me, False, "", True, Nothing)
            _row("Timer") = Value
            OnPropertyChanged(TimerEventArgs)
        End Set
    End Property

    Public ReadOnly Property Type As Valvivio.Enums.IOCBType
        Get
            ' This uses the same fallback as Timer, so a deleted or null Type reads as the enum's
            ' zero value.
            Return If(_row.RowState <> DataRowState.Deleted AndAlso Not IsDBNull(_row("Type")), _row("Type"), 0)
        End Get
    End Property

#End Region

#Region " Navigational Properties "

    Public Overloads ReadOnly Property Parent As Valvivio.ACU
        Get
            ' DirectCast throws if the base parent is not an ACU; both constructors pass an ACU.
            Return DirectCast(MyBase.Parent, Valvivio.ACU)
        End Get
    End Property

#End Region

#Region " Methods "

    ''' <summary>
    ''' Returns the error text for one property, or an empty string when it is valid. Timer is
    ''' checked here, Type never reports an error, and every other property is left to the base
    ''' class.
    ''' </summary>
    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName

                Case "Timer"
                    Try
                        'Don't forget about inherited validation
                        Dim results As New List(Of ValidationResult)
                        Dim vc As New ValidationContext(Me) With {.MemberName = propertyName}
                        ' The current Timer is read through TypeDescriptor. TryValidateProperty
                        ' collects failures into results instead of throwing, and each message
                        ' goes on its own line.
                        Validator.TryValidateProperty(ComponentModel.TypeDescriptor.GetProperties(Me)(propertyName).GetValue(Me), vc, results)
                        If results.Count > 0 Then
                            Dim sb As New System.Text.StringBuilder
                            For Each vr In results
                                sb.AppendLine(vr.ErrorMessage)
                            Next
                            result = sb.ToString
                        End If
                    Catch ex As ArgumentException
                    End Try
                Case "Type"
                    ' all good
                Case Else
                    result = MyBase.Item(propertyName)
            End Select
            Return result
        End Get
    End Property

    Public ReadOnly Property CanManuallyPulse As Boolean
        Get
            Return DAL.IOCB.CanManuallyPulse(Me.Id)
        End Get
    End Property

    ''' <summary>
    ''' Runs the base PreSave first, then hands the row to DAL.IOCB.Add.
    ''' </summary>
    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        DAL.IOCB.Add(_row)
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.IOCB.Delete(_row)
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Saves changes to the database
    ''' </summary>
    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        ' objType is assigned only when WasModified is true.
        Dim objType As Enums.SystemTransactionType = Nothing

        If Me.WasModified Then
            ' Example: a new row is Detached and gives Created, a removed row gives Deleted, and a
            ' loaded, edited row gives Updated.
            If _row.RowState = DataRowState.Detached Then
                objType = Enums.SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                objType = Enums.SystemTransactionType.Deleted
            Else
                objType = Enums.SystemTransactionType.Updated
            End If

            ' PreSave adds the row through DAL.IOCB.Add, so a deleted row skips it.
            If _row.RowState <> DataRowState.Deleted Then PreSave()

            DAL.IOCB.Save(_row, transaction)

            'save row version
            Me.SaveStatusRow(transaction)

            ' A transaction still pending from an earlier Save is rolled back, so at most one
            ' audit record stays unresolved.
            If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()

            If _propertyHistory.Count > 0 Then
                Dim o As New List(Of Object) From {Me}
                ' Parent.Parent must be a Site; otherwise the cast throws.
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(objType, o, _propertyHistory, DirectCast(Me.Parent.Parent, Site), "", "")
                _savedSystemTransaction.Save(transaction)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Checks for changes from the dts - and merges those changes with any local ones (possible conflict - disregarded for now)
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Int64)
        MyBase.CheckForChanges(maxRowVersion)

        ' A row version newer than maxRowVersion means the data changed, so notifications are
        ' raised again for bound readers.
        If Me.OriginalRowVersion > maxRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        ' Adds the Timer notification to those raised by the base class.
        OnPropertyChanged(TimerEventArgs)
    End Sub

    ''' <summary>
    ''' The base class accepts first, then the row is accepted through DAL.IOCB only if it is
    ''' attached. Finally the history is cleared and the pending audit transaction is committed and
    ''' released.
    ''' </summary>
    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            DAL.IOCB.AcceptChanges({_row})
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        ' If the property is accessed by the UI framework, it will automatically find the new value.
        If _row.RowState <> DataRowState.Detached AndAlso _row.HasVersion(DataRowVersion.Original) Then RaisePropertyChangedEvents()
        ' The history is cleared and any pending transaction is rolled back, so the next Save
        ' starts clean.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Momentarily swings this IOCB.
    ''' </summary>
    Public Function Pulse() As Guid
        ' kg starts as Guid.Empty and is returned unchanged when the database is unreachable. The
        ' Input check comes first, so it throws even when offline, while the role is checked only
        ' once a connection is possible.
        Dim kg As New Guid()
        If Me.Type = Enums.IOCBType.Input Then Throw New System.NotSupportedException("You cannot pulse an IOCB Input.")
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return kg
        ' The caller's principal must be a ValvivioPrincipal in the CanPulse role.
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanPulse") Then Throw New System.Security.SecurityException(GetResource("CanPulse"))

        ' create the transaction
        kg = CreateIOCBPulsePackage(Me)

        ' The attempt is logged only after the package is created; the package Guid is what the
        ' caller gets back.
        Dim st As New SystemTransaction(Enums.SystemTransactionType.Pulse, "Pulse Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
        st.Save()

        Return kg

    End Function

    Public Function Toggle() As Guid
        Dim kg As New Guid()
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return kg
        ' An Armed status means this call disarms and needs CanDisarm; any other status means it
        ' arms and needs CanArm.
        If CType(Me.ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
            'we are going to disarm
            If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanDisarm") Then Throw New System.Security.SecurityException(GetResource("CanDisarm"))
        Else
            'we are going to arm
            If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanArm") Then Throw New System.Security.SecurityException(GetResource("CanArm"))
        End If
        'just send the command - trust the ACU to do what it needs to do
        kg = CreateIOCBTogglePackage(Me)
        ' ArmedStatus is read again here to choose whether a Disarmed or an Armed transaction is
        ' recorded.
        If CType(Me.ArmedStatus, Enums.ArmedStatus) = Enums.ArmedStatus.Armed Then
            'we are going to disarm
            Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Toggle IOCB Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
            st.Save()
        Else
            'we are arming
            Dim st As New SystemTransaction(Enums.SystemTransactionType.Armed, "Toggle IOCB Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
            st.Save()
        End If
        Return kg
    End Function

    Public Function RevertToTimeZoneAssigned() As Guid
        Dim kg As New Guid
        ' As with Pulse, an Input throws before connectivity is checked, and the
        ' CanRevertToSchedule role is required.
        If Me.Type = Enums.IOCBType.Input Then Throw New System.NotSupportedException("You cannot revert an IOCB Input.")
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return kg
        If Not TypeOf System.Threading.Thread.CurrentPrincipal Is Valvivio.ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") Then Throw New System.Security.SecurityException(GetResource("RevertToSchedule"))
        'just send the command - trust the ACU to do what it needs to do
        kg = CreateIOCBRevertPackage(Me)
        Dim st As New SystemTransaction(Enums.SystemTransactionType.Disarmed, "Revert IOCB Back To Auto Attempted", New List(Of Object) From {Me}, DirectCast(Me.Parent.Parent, Site), "", Nothing)
        st.Save()
        Return kg
    End Function

#End Region

End Class
