' Wraps one intrusion panel user's DataRow and exposes its columns as validated, change-notifying
' properties. Each setter checks the DataAnnotations attributes first, records the old value in
' the property history, writes the row and then raises PropertyChanged. Save decides whether the
' row was created, updated or deleted and writes it through the DAL. When history exists, Save
' also writes a system transaction record inside the same DbTransaction. AcceptChanges or
' RejectChanges must follow to settle the row, the history, the pending transaction record and the
' modified flag.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Public Class IntrusionUser
    Inherits UniqueBase

#Region "Fields"

    Private _parent As ICU
    ''' <summary>
    ''' Set by Save only when history was recorded, and kept until AcceptChanges or RejectChanges
    ''' settles it and sets it back to Nothing.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing
    ''' <summary>
    ''' Only the IsActive and PIN setters set this flag, so changing Name, Description or Number
    ''' alone leaves WasModified False.
    ''' </summary>
    Private _wasModified As Boolean
    ''' <summary>
    ''' Each context is built once in the constructors and reused by its setter. Its MemberName
    ''' tells Validator which property's attributes to apply.
    ''' </summary>
    Private DescriptionValidationContext As Object
    Private IsActiveValidationContext As Object
    Private NameValidationContext As Object
    Private NumberValidationContext As Object
    Private PINValidationContext As Object
    ''' <summary>
    ''' One shared instance per property, reused by every raise, so no event-args object is
    ''' allocated per change.
    ''' </summary>
    Protected Shared ReadOnly DescriptionEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("Description")
    Protected Shared ReadOnly IsActiveEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("IsActive")
    Protected Shared ReadOnly NameEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("Name")
    Protected Shared ReadOnly NumberEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("Number")
    Protected Shared ReadOnly PINEventArgs As System.ComponentModel.PropertyChangedEventArgs = New System.ComponentModel.PropertyChangedEventArgs("PIN")


#End Region

#Region " Constructors "

    ''' <summary>
    ''' Wraps a row that already exists, so no column is written here.
    ''' </summary>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ICU)
        MyBase.New(row, parent)
        DescriptionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}
        IsActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        NumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
        PINValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PIN"}
    End Sub

    Protected Friend Sub New(ByVal parent As ICU)
        ' Starts from a fresh row supplied by the DAL, leaving every column at the row's defaults.
        MyBase.New(DAL.IntrusionUser.Create(), parent)
        DescriptionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}
        IsActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        NumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
        PINValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PIN"}
    End Sub

    Protected Friend Sub New(ByVal parent As ICU, name As String, number As Integer, pin As Integer, securityLevel As Integer, Optional description As String = Nothing)
        MyBase.New(DAL.IntrusionUser.Create(), parent)
        DescriptionValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Description"}
        IsActiveValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "IsActive"}
        NameValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Name"}
        NumberValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Number"}
        PINValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "PIN"}
        ' Columns are written straight to the row, bypassing the property setters, so no
        ' validation, PIN uniqueness check or history entry happens at construction.
        _row("Panel_ID") = parent.ID
        _row("Name") = name
        _row("Number") = number
        _row("PIN") = pin
        _row("SecurityLevel") = securityLevel
        _row("Description") = description

        'Mark the "Master Code" as active by default
        If (number = ICU.MasterUserNumber AndAlso parent.PanelType <> Enums.PanelType.DSCMaxsys) Or (number = 1 AndAlso parent.PanelType = Enums.PanelType.DSCMaxsys) Then
            _row("IsActive") = True
        Else
            _row("IsActive") = False
        End If
    End Sub

#End Region

#Region " Public Properties / Methods "

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredDescription"), StringLength(255, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthDescription")> _
    Public Property Description() As String
        Get
            ' ToString is used here so a DBNull column reads as empty text instead of failing the
            ' conversion.
            Return _row("Description").ToString()
        End Get
        Set(ByVal value As String)
            ' Validation runs before anything is touched, so a failing value throws a
            ' ValidationException and leaves the row, history and listeners unchanged.
            Validator.ValidateProperty(value, DescriptionValidationContext)
            ' The getter runs before the assignment, so the history captures the old value.
            _propertyHistory.Add("Description", Description, Me)
            _row("Description") = value
            OnPropertyChanged(DescriptionEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredIsActive")> _
    Public Property IsActive() As Boolean
        Get
            Return CBool(_row("IsActive"))
        End Get
        Set(ByVal value As Boolean)
            Validator.ValidateProperty(value, IsActiveValidationContext)
            _propertyHistory.Add("IsActive", IsActive(), Me)
            _row("IsActive") = value
            ' Flags the user so WasModified reports it even though the other base bookkeeping is
            ' unchanged.
            _wasModified = True
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredName"), StringLength(50, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="LengthName")> _
    Public Property Name() As String
        Get
            Return CStr(_row("Name"))
        End Get
        Set(ByVal value As String)
            Validator.ValidateProperty(value, NameValidationContext)
            _propertyHistory.Add("Name", Name, Me)
            _row("Name") = value
            OnPropertyChanged(NameEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredNumber")> _
    Public Property Number() As Integer
        Get
            Return CInt(_row("Number"))
        End Get
        Set(ByVal value As Integer)
            Validator.ValidateProperty(value, NumberValidationContext)
            _propertyHistory.Add("Number", Number, Me)
            _row("Number") = value
            OnPropertyChanged(NumberEventArgs)
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredIntrusionUserPIN"), _
    Range(-1,9999, ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="DSCRequiredPIN")> _
    Public Property PIN() As Integer
        Get
            Return CInt(_row("PIN"))
        End Get
        Set(ByVal value As Integer)
            ' Range admits -1 through 9999, so 10000 throws here before the uniqueness check.
            Validator.ValidateProperty(value, PINValidationContext)
            ' -1 is exempt and may be shared by any number of users. Any other value must be
            ' unique among the parent's users, excluding this one. For example, if another user
            ' holds 1234, setting 1234 throws. Re-setting this user's own PIN passes because of
            ' the IsNot Me test.
            If value <> -1 AndAlso ((Parent.Users.Where(Function(x) x.PIN = value AndAlso x IsNot Me)).Count() > 0) Then
                Throw New ValidationException(Utils.GetDataValidationResource("PINAlreadyUsed"))
            End If
            _propertyHistory.Add("PIN", PIN, Me)
            _row("PIN") = value
            _wasModified = True
            OnPropertyChanged(PINEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Shadows the base Parent and casts it to ICU so the PIN check and Save can reach Users, Name
    ''' and the panel's own parent.
    ''' </summary>
    Public Shadows ReadOnly Property Parent() As ICU
        Get
            Return CType(MyBase.Parent, ICU)
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified() As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#Region " Public Events "

    ''' <summary>
    ''' Raised by RejectChanges when the rejected row ends up Detached, so subscribers can drop this
    ''' user.
    ''' </summary>
    Friend Event IntrusionUserRejected(item As IntrusionUser)

#End Region

#Region " Friend Methods "

    Friend Overrides Sub PreSave()
        MyBase.PreSave()
        ' Runs after the base pre-save work and hands the row to the DAL's Add.
        DAL.IntrusionUser.Add(_row)
    End Sub

    Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        Dim type As New Enums.SystemTransactionType
        ' The type is taken from the row state on entry, before PreSave runs. Detached maps to
        ' Created, Deleted maps to Deleted, and Added, Modified or Unchanged map to Updated.
        If _row.RowState = DataRowState.Detached Then
            type = Enums.SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            type = Enums.SystemTransactionType.Deleted
        Else
            type = Enums.SystemTransactionType.Updated
        End If
        ' PreSave is skipped for deleted rows and for rows with no pending change.
        If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Unchanged Then PreSave()

        DAL.IntrusionUser.Save(_row, transaction)
        If _propertyHistory.Count > 0 Then
            ' The record is only written when history exists. It uses the history's transaction
            ' type, this user, and the panel's parent, and it is labelled with the panel name,
            ' e.g. "Access Control Unit: Front Panel".
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(type, New List(Of Object)({Me}), _propertyHistory, Parent.Parent, String.Format("Access Control Unit: {0}", Parent.Name), "")
            ' Uses the same DbTransaction as the row, so both commit or roll back together.
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        ' Only marks the row through the DAL; nothing is written until Save runs with the row in
        ' the Deleted state.
        DAL.IntrusionUser.Delete(_row)
    End Sub

    ''' <summary>
    ''' Shadows rather than overrides, so this version runs only when it is called through an
    ''' IntrusionUser reference.
    ''' </summary>
    Friend Shadows Sub AcceptChanges()
        ' Detached rows have nothing to accept, so they are skipped.
        If _row.RowState <> DataRowState.Detached Then DAL.IntrusionPartition.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        ' An unchanged row needs no reject and no refresh. The history, pending record and flag
        ' are still cleared below.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            _parent = Nothing
            ' A row that is Detached after the reject never reached the table, so the user is
            ' announced as rejected rather than refreshed.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent IntrusionUserRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Refreshes bindings only when the row version loaded with this row is newer than the
        ' given maximum, e.g. 12 against 10 raises the events, while 10 against 12 does not.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    ''' <summary>
    ''' Raises the base properties first, then all five columns here, so bound views re-read every
    ''' value.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(IsActiveEventArgs)
        OnPropertyChanged(DescriptionEventArgs)
        OnPropertyChanged(NameEventArgs)
        OnPropertyChanged(NumberEventArgs)
        OnPropertyChanged(PINEventArgs)
    End Sub

    Public Overrides Function ToString() As String
        ' Display text is the user's name.
        Return Name
    End Function

#End Region

End Class
