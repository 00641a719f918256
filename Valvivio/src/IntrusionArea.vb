' Wraps one intrusion area belonging to a parent ICU around a data row, adding an audited active
' flag, persistence and arm/disarm commands to TogglableDevice. Changes to IsActive are logged in
' _propertyHistory. Save writes the area row and its status row inside the caller's transaction
' and, if there is history, stores an audit SystemTransaction in _savedSystemTransaction.
' AcceptChanges or RejectChanges then settles that transaction and clears the history, so a Save
' should be followed by one of them. Arm and Disarm check roles, build a command package through
' Comms and log the attempt.
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.Enums

Public Class IntrusionArea
    Inherits TogglableDevice
    ''' <summary>
    ''' One shared args object serves every IsActive notification, from both the setter and
    ''' RaisePropertyChangedEvents.
    ''' </summary>
    Protected Shared Shadows ReadOnly IsActiveEventArgs As New System.ComponentModel.PropertyChangedEventArgs("IsActive")

    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' The cast holds because both constructors accept only an ICU parent; DirectCast would throw
    ''' if the base Parent were anything else.
    ''' </summary>
    Public Shadows ReadOnly Property Parent As ICU
        Get
            Return DirectCast(MyBase.Parent, ICU)
        End Get
    End Property

    Private _TroubleStatus As [Enum]

    Private Property TroubleStatus As [Enum]
        Get
            Return _TroubleStatus
        End Get
        Set(value As [Enum])
            _TroubleStatus = value
        End Set
    End Property

    <Required(ErrorMessageResourceType:=GetType(My.Resources.DataValidation), ErrorMessageResourceName:="RequiredIsActive")>
    Public Overloads Property IsActive As Boolean
        Get
            Return CBool(_row("IsActive"))
        End Get
        Set(value As Boolean)
            ' History is recorded before the row is written, so the getter still returns the old
            ' value; switching True to False logs True.
            _propertyHistory.Add("IsActive", IsActive, Me, False, "", True, Nothing)
            _row("IsActive") = value
            OnPropertyChanged(IsActiveEventArgs)
        End Set
    End Property

    Protected Friend Sub New(row As DataRow, parent As ICU)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' Only area number 1 starts active. The name pads the number to two digits, so number 3
    ''' becomes "&lt;resource text&gt; # 03".
    ''' </summary>
    Protected Friend Sub New(parent As ICU, number As Integer)
        MyBase.New(DAL.IntrusionArea.Create, parent, number)
        _row("Panel_ID") = parent.ID
        If number = 1 Then
            _row("IsActive") = True
        Else
            _row("IsActive") = False
        End If
        _row("Name") = $"{Utils.GetResource("IntrusionArea")} # {number:D2}"
    End Sub

    ''' <summary>
    ''' The base PreSave runs first, then the row is handed to DAL.IntrusionArea.Add.
    ''' </summary>
    Friend Overloads Sub PreSave()
        MyBase.PreSave()
        DAL.IntrusionArea.Add(_row)
    End Sub

    ''' <summary>
    ''' The area row is deleted through the data layer before the base class deletes its own data.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.IntrusionArea.Delete(_row)
        MyBase.Delete()
    End Sub

    Protected Friend Overloads Sub Save(transaction As DbTransaction)
        ' The action is read from RowState before saving changes it: Detached gives Created,
        ' Deleted gives Deleted, anything else gives Updated.
        Dim actionPerformed As New SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            actionPerformed = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            actionPerformed = SystemTransactionType.Deleted
        Else
            actionPerformed = SystemTransactionType.Updated
        End If
        ' An audit transaction kept from an earlier Save is rejected first, so repeating Save
        ' before accept or reject replaces that record instead of adding a second one.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        ' New and modified rows go through PreSave; unchanged and deleted rows skip it.
        If _row.RowState <> DataRowState.Deleted AndAlso _row.RowState <> DataRowState.Unchanged Then
            PreSave()
        End If
        DAL.IntrusionArea.Save(_row, transaction)
        SaveStatusRow(transaction)
        ' An audit entry is written only when history exists. It is attributed to the ICU's own
        ' parent and labelled with the ICU's name.
        If _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(actionPerformed, New List(Of Object) From {Me}, _propertyHistory, Parent.Parent, $"Access Control Unit: {Parent.Name}", "")
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    ''' <summary>
    ''' Events fire only when OriginalRowVersion is newer: 12 against 10 raises them, 10 against 10
    ''' does not.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(MaxRowVersion As Long)
        If OriginalRowVersion > MaxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    Public Overrides Sub RejectChanges()

        ' If the base reject leaves the row Detached, the area was never saved, so AreaRejected
        ' tells listeners to drop it. Otherwise restored values are announced. History and any
        ' audit transaction are cleared in both cases.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent AreaRejected(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        ' A Detached row has nothing stored, so the data-layer accept is skipped.
        If _row.RowState <> DataRowState.Detached Then
            DAL.IntrusionArea.AcceptChanges(_row)
        End If
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(IsActiveEventArgs)
    End Sub

    Friend Event AreaRejected(item As IntrusionArea)

    ''' <summary>
    ''' Returns Guid.Empty without logging if the database cannot be reached. Throws
    ''' SecurityException unless the current principal is a ValvivioPrincipal in the CanArm role.
    ''' </summary>
    Public Function Arm() As Guid
        Dim rreturn As New Guid
        rreturn = Guid.Empty

        ' Throw exceptions if necessary
        If DAL.DatabaseState.CanConnect = False Then Return rreturn

        Dim isSecure As Boolean = False
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            If Thread.CurrentPrincipal.IsInRole("CanArm") Then
                isSecure = True
            End If
        End If
        If Not isSecure Then Throw New SecurityException(Utils.GetResource("CanArm"))

        ' The audit entry records only an attempt, because at this point only the package has been
        ' created. Its Guid is what the caller gets back.
        rreturn = Comms.CreateArmAreaPackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.Armed, "Arm Intrusion Area Attempted", New List(Of Object) From {Me}, Parent.Parent, "", Nothing)
        st.Save()

        Return rreturn
    End Function

    ''' <summary>
    ''' Mirrors Arm but requires the CanDisarm role. The connection check comes before the role
    ''' check, so with no database it returns Guid.Empty for any caller, without throwing or
    ''' logging.
    ''' </summary>
    Public Function Disarm() As Guid
        Dim rreturn As New Guid
        rreturn = Guid.Empty

        ' Throw exceptions if necessary
        If DAL.DatabaseState.CanConnect = False Then Return rreturn

        Dim isSecure As Boolean = False
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            If Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
                isSecure = True
            End If
        End If
        If Not isSecure Then Throw New SecurityException(Utils.GetResource("CanDisarm"))

        rreturn = Comms.CreateDisarmAreaPackage(Me)
        Dim st As New SystemTransaction(SystemTransactionType.Disarmed, "Disarm Intrusion Area Attempted", New List(Of Object) From {Me}, Parent.Parent, "", Nothing)
        st.Save()

        Return rreturn
    End Function
End Class
