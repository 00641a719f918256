' Defines event data carrying an old and a new count, and an intrusion partition device that
' belongs to an ICU panel and wraps a DAL row. Save picks a transaction type from the row state,
' stores the row and its status row, and logs a system transaction when property history holds
' changes. That logged transaction stays pending until AcceptChanges or RejectChanges settles it
' along with the row, and a later Save first rejects any pending one. Arm and Disarm check the
' database connection and the caller's role, send a package through Comms and log the attempt.
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Enums
Imports System.Data.Common
Imports System.Security.Principal
Imports System.Threading

''' <summary>
''' Event data holding a count before and after a change; both values are set by the constructor.
''' </summary>
Public Class TScheduleCountChangeEventArgs
    Inherits System.EventArgs
    Private _OldCount As Integer
    Property OldCount As Integer
        Get
            Return _OldCount
        End Get
        Set(ByVal value As Integer)
            _OldCount = value
        End Set
    End Property
    Private _NewCount As Integer
    Property NewCount As Integer
        Get
            Return _NewCount
        End Get
        Set(ByVal value As Integer)
            _NewCount = value
        End Set
    End Property

    Public Sub New(ByVal oldNum As Integer, ByVal newNum As Integer)
        OldCount = oldNum
        NewCount = newNum

    End Sub
End Class
Public Class IntrusionPartition
    Inherits TogglableDevice
    Friend Event PartitionRejected(ByVal item As IntrusionPartition)
    Private _savedSystemTransaction As SystemTransaction = Nothing

    Public Shadows ReadOnly Property Parent() As ICU
        Get
            Return CType(MyBase.Parent, ICU)
        End Get
    End Property

    Private Property TroubleStatus As [Enum]

    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As ICU)
        MyBase.New(row, parent)
    End Sub
    Protected Friend Sub New(ByVal parent As ICU, ByVal number As Integer)

        MyBase.New(DAL.IntrusionPartition.Create, parent, number)
        _row("Panel_ID") = parent.ID
        ' Numbers up to 8 get a formatted name, so number 3 becomes the resource text followed by
        ' " # 03"; numbers 9 to 12 get trouble names, and any other number leaves Name unset.
        If number <= 8 Then
            _row("Name") = String.Format("{0} # {1:D2}",
                                         Utils.GetResource("IntrusionPartition"),
                                         number)
            Return
        End If
        Select Case number
            Case 9
                _row("Name") = Utils.GetResource("SystemTrouble")
            Case 10
                _row("Name") = Utils.GetResource("PanelACTrouble")
            Case 11
                _row("Name") = Utils.GetResource("PanelBatteryTrouble")
            Case 12
                _row("Name") = Utils.GetResource("FireTrouble")
        End Select
    End Sub
    ''' <summary>
    ''' Saves the changes to the database.
    ''' </summary>
    Friend Sub PreSave()
        MyBase.PreSave()
        ' Just in case this object is new.
        DAL.IntrusionPartition.Add(_row)
    End Sub
    ''' <summary>
    ''' The row is removed through the DAL before the base class runs its own delete steps.
    ''' </summary>
    Protected Friend Overrides Sub Delete()
        DAL.IntrusionPartition.Delete(_row)
        MyBase.Delete()
    End Sub

    Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        ' The type is read before PreSave runs, so a row that starts out detached is logged as
        ' Created.
        Dim saveType As New SystemTransactionType
        If _row.RowState = DataRowState.Detached Then
            saveType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            saveType = SystemTransactionType.Deleted
        Else
            saveType = SystemTransactionType.Updated
        End If
        ' Rejecting an earlier pending transaction keeps at most one unsettled log entry per
        ' partition.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
        End If

        ' Deleted and unchanged rows skip PreSave, so they are not added to the DAL again.
        If Not (_row.RowState = DataRowState.Deleted OrElse _row.RowState = DataRowState.Unchanged) Then
            PreSave()
        End If
        DAL.IntrusionPartition.Save(_row, transaction)

        ' The status row is saved in the same database transaction as the partition row.
        SaveStatusRow(transaction)
        'Analytics: Log system transaction
        If _propertyHistory.Count > 0 Then
            ' The transaction is kept in a field so that AcceptChanges or RejectChanges can settle
            ' it later.
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(
                saveType,
                New List(Of Object)(New Object() {Me}),
                _propertyHistory,
                CType(Parent.Parent, Site),
                $"Access Control Unit: {Parent.Name}",
                ""
            )
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        ' Change events fire only when the stored row version is newer than the given maximum; a
        ' version of 12 against a maximum of 10 raises them, while 10 against 10 does not.
        If OriginalRowVersion > maxRowVersion Then RaisePropertyChangedEvents()
    End Sub

    Public Overrides Sub RejectChanges()
        ' An unchanged row skips both the base rejection and the change events.
        If _row.RowState <> DataRowState.Unchanged Then
            MyBase.RejectChanges()
            ' A row that is detached after rejection was never saved, so PartitionRejected lets
            ' listeners drop this partition.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent PartitionRejected(Me)
            Else
                ' Need to refetch old values.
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
        ' A detached row has no DAL entry, so there is nothing to accept there.
        If Not _row.RowState = DataRowState.Detached Then DAL.IntrusionPartition.AcceptChanges(_row)
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
    End Sub
    Public Function Arm(Optional PowSerWMaster As Boolean = False) As Guid
        'Returns the guid from the package sent.
        Dim packageGuid As Guid = Guid.Empty

        ' When the database is unreachable, Guid.Empty is returned without a permission check or a
        ' log entry.
        If Not DAL.DatabaseState.CanConnect Then
            Return packageGuid
        End If

        ' The role check runs only after the connection check; a caller without the role gets a
        ' SecurityException before any package is built.
        If Not Thread.CurrentPrincipal.IsInRole("CanArm") Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        packageGuid = Comms.CreateArmPartitionPackage(Me, PowSerWMaster)
        ' The log records only that an arm was attempted, and it is saved without any database
        ' transaction.
        Dim sysTran As New SystemTransaction(SystemTransactionType.Armed, "Arm Intrusion Partition Attempted", CType(New List(Of Object)(New Object() {Me}), List(Of Object)), CType(Parent.Parent, Site), "", Nothing)
        sysTran.Save()
        Return packageGuid

    End Function
    Public Function Disarm() As Guid
        'Returns the guid from the package sent.
        Dim packageGuid As Guid = Guid.Empty

        ' Same as Arm: Guid.Empty with no permission check or log when the database is unreachable.
        If Not DAL.DatabaseState.CanConnect Then
            Return packageGuid
        End If

        ' As in Arm, a caller without the role gets an exception before any package is created.
        If Not Thread.CurrentPrincipal.IsInRole("CanDisarm") Then
            Throw New Security.SecurityException(Utils.GetDataValidationResource("NoFeaturePermission"))
        End If
        packageGuid = Comms.CreateDisarmPartitionPackage(Me)
        Dim sysTran As New SystemTransaction(SystemTransactionType.Disarmed, "Disarm Intrusion Partition Attempted", CType(New List(Of Object)(New Object() {Me}), List(Of Object)), CType(Parent.Parent, Site), "", Nothing)
        sysTran.Save()
        Return packageGuid
    End Function
End Class
