Imports Valvivio.Enums
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Threading
Imports System.DirectoryServices.AccountManagement
Imports System.Security
Imports System.Security.Principal
Imports System.Runtime.Serialization
Imports System.Net.Mail
Imports System.DirectoryServices
Imports Valvivio.Control

<DataContract()>
Public Class Floor
    Inherits TogglableDevice

    Protected Friend Sub New(ByVal row As DataRow, ByVal parentBank As Bank)
        MyBase.New(row, parentBank)
        _previousRowVersion = MyBase.OriginalRowVersion()
    End Sub
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentSite As Site)
        MyBase.New(row, parentSite)
    End Sub
    Protected Friend Sub New(ByVal parentBank As Bank, ByVal number As Integer)
        MyBase.New(DAL.Floor.Create(), parentBank, number)
        _row("Name") = String.Format("{0} # {1:D2}", Utils.GetResource("Floor"), number)
        _row("PhysicalFloorNumber") = number
        _row("DestinationFrontOnMode") = False
        _row("DestinationRearOnMode") = False
        _row("DestinationFrontOffMode") = False
        _row("DestinationRearOffMode") = False
    End Sub

#Region "Properties"

    Private _savedSystemTransaction As SystemTransaction = Nothing
    Private _previousRowVersion As Long = -1

    Public Shadows ReadOnly Property Parent() As Bank
        Get
            Return CType(MyBase.Parent, Bank)
        End Get
    End Property

    <DataMember(Name:="PhysicalFloorNumber")>
    Public Property PhysicalFloorNumber() As Integer?
        Get
            Dim result As Integer? = Nothing
            If IsDBNull(_row("PhysicalFloorNumber")) = False Then
                result = CType(_row("PhysicalFloorNumber"), Integer?)
            End If
            Return result
        End Get
        Set(ByVal value As Integer?)
            _propertyHistory.Add("PhysicalFloorNumber", PhysicalFloorNumber, Me, False, "", True, Nothing)
            If value.HasValue = False Then
                _row("PhysicalFloorNumber") = DBNull.Value
            Else
                _row("PhysicalFloorNumber") = value
            End If
            OnPropertyChanged(PhysicalFloorNumberEventArgs)
        End Set
    End Property
    Private PhysicalFloorNumberEventArgs As New PropertyChangedEventArgs("PhysicalFloorNumber")

    Public Property DestinationFrontOnMode() As Boolean
        Get
            Return CType(_row("DestinationFrontOnMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            _row("DestinationFrontOnMode") = value
            OnPropertyChanged(DestinationFrontOnModeEventArgs)
        End Set
    End Property
    Private DestinationFrontOnModeEventArgs As New PropertyChangedEventArgs("DestinationFrontOnMode")

    Public Property DestinationRearOnMode() As Boolean
        Get
            Return CType(_row("DestinationRearOnMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            _row("DestinationRearOnMode") = value
            OnPropertyChanged(DestinationRearOnModeEventArgs)
        End Set
    End Property
    Private DestinationRearOnModeEventArgs As New PropertyChangedEventArgs("DestinationRearOnMode")

    Public Property DestinationFrontOffMode() As Boolean
        Get
            Return CType(_row("DestinationFrontOffMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            _row("DestinationFrontOffMode") = value
            OnPropertyChanged(DestinationFrontOffModeEventArgs)
        End Set
    End Property
    Private DestinationFrontOffModeEventArgs As New PropertyChangedEventArgs("DestinationFrontOffMode")

    Public Property DestinationRearOffMode() As Boolean
        Get
            Return CType(_row("DestinationRearOffMode"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            _row("DestinationRearOffMode") = value
            OnPropertyChanged(DestinationRearOffModeEventArgs)
        End Set
    End Property
    Private DestinationRearOffModeEventArgs As New PropertyChangedEventArgs("DestinationRearOffMode")

    Default Public Overrides ReadOnly Property Item(ByVal propertyName As String) As String
        Get
            Dim result As String = String.Empty

            Select Case propertyName
                Case "PhysicalFloorNumber"
                    'Nothing to do.
                Case Else
                    result = MyBase.Item(propertyName)
            End Select

            Return result
        End Get
    End Property

    Friend Event FloorRejectedEvent(ByVal sender As Floor)

#End Region

#Region "Methods"

    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        If WasModified() = True Then
            Return MyBase.Validate(validationErrors)
        Else
            Return True ' Unchanged records are always valid
        End If
    End Function

    Protected Overrides Sub PreSave()
        MyBase.PreSave()
        If IsNew() = True Then
            DAL.Floor.Add(_row)
        End If
    End Sub
    Protected Friend Overrides Sub Delete()
        DAL.Floor.Delete(_row)
        'This must come after the delete!
        MyBase.Delete()
    End Sub

    Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        If WasModified() = True Then
            Dim transactionType As SystemTransactionType = Nothing

            If _row.RowState = DataRowState.Detached Then
                transactionType = SystemTransactionType.Created
            ElseIf _row.RowState = DataRowState.Deleted Then
                transactionType = SystemTransactionType.Deleted
            Else
                transactionType = SystemTransactionType.Updated
            End If
            If _row.RowState() <> DataRowState.Deleted Then
                PreSave()
            End If
            SaveStatusRow(transaction)
            DAL.Floor.Save(_row, transaction)

            'When saving a record, also reject the changes of the saved system transaction
            If _savedSystemTransaction IsNot Nothing Then
                _savedSystemTransaction.RejectChanges()
            End If

            If _propertyHistory.Count > 0 Then
                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object)(New Object() {Me}), _propertyHistory, Parent.Parent, "", "")
                _savedSystemTransaction.Save(transaction)
            End If
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        MyBase.CheckForChanges(_previousRowVersion)
        If OriginalRowVersion > _previousRowVersion Then
            Me.RaisePropertyChangedEvents()
        End If
        _previousRowVersion = OriginalRowVersion
    End Sub

    ''' <summary>Checks against the version this floor last saw.</summary>
    Friend Overloads Sub CheckForChanges()
        CheckForChanges(_previousRowVersion)
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _row.RowState <> DataRowState.Detached Then
            DAL.Floor.AcceptChanges(_row)
        End If

        'Clear change data when changes are committed
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        If _row.RowState <> DataRowState.Unchanged Then
            'Rows that have been deleted locally will be in the detached state after the
            'changes have been rejected. Any other state indicates a change in the database.
            If _row.RowState <> DataRowState.Detached Then
                MyBase.RejectChanges()
                If _row.RowState = DataRowState.Detached Then
                    RaiseEvent FloorRejectedEvent(Me)
                Else
                    Me.RaisePropertyChangedEvents()
                End If
            Else
                RaiseEvent FloorRejectedEvent(Me)
            End If
        End If

        'Clear change data when changes are rolled back
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
    End Sub

    Public Sub TimedUnlock(ByVal minutes As Integer)
        If DAL.DatabaseState.CanConnect() = True Then
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse Thread.CurrentPrincipal.IsInRole("CanTimed") = False Then
                Throw New SecurityException(Utils.GetResource("CanTimed"))
            End If
            Dim currentEcu As ECU
            If minutes < 2 Or minutes > 10080 Then
                Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
            Else
                For Each currentEcu In Me.Parent.ECUs
                    Comms.CreateFloorTimedUnlockPackage(Me, currentEcu, minutes)
                Next
            End If

            'Generate system transaction
            Dim s As New SystemTransaction(SystemTransactionType.Disarmed, "Timed Unsecure Floor Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
            s.Save()
        End If
    End Sub
    Public Sub TimedUnlock(ByVal untilTime As DateTime)
        If DAL.DatabaseState.CanConnect() = True Then
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse Thread.CurrentPrincipal.IsInRole("CanTimed") = False Then
                Throw New SecurityException(Utils.GetResource("CanTimed"))
            End If
            If CInt(ArmedStatus) <> 0 Then
                Dim currentEcu As ECU
                Dim timeDifference As TimeSpan = untilTime.Subtract(Now)
                Dim minutes As Integer = 0
                minutes = timeDifference.Days * 24 * 60
                minutes = minutes + timeDifference.Hours * 60
                minutes = minutes + timeDifference.Minutes
                If minutes < 2 Or minutes > 10080 Then
                    Throw New InvalidOperationException(Utils.GetDataValidationResource("InvalidUnlockTime"))
                Else
                    For Each currentEcu In Me.Parent.ECUs
                        Comms.CreateFloorTimedUnlockPackage(Me, currentEcu, minutes)
                    Next
                End If

                'Generate system transaction
                Dim s As New SystemTransaction(SystemTransactionType.Disarmed, "Timed Unsecure Floor Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
                s.Save()
            End If
        End If
    End Sub
    Public Sub Unsecure()
        If DAL.DatabaseState.CanConnect() = True Then
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse Thread.CurrentPrincipal.IsInRole("CanDisarm") = False Then
                Throw New SecurityException(Utils.GetResource("CanDisarm"))
            End If

            Dim currentEcu As ECU
            For Each currentEcu In Me.Parent.ECUs
                Comms.CreateFloorSecurePackage(Me, currentEcu, PackageType.UnsecureFloor)
            Next

            'Generate system transaction
            Dim s As New SystemTransaction(SystemTransactionType.Disarmed, "Unsecure Floor Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
            s.Save()
        End If
    End Sub
    Public Sub Secure()
        If DAL.DatabaseState.CanConnect() = True Then
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse Thread.CurrentPrincipal.IsInRole("CanArm") = False Then
                Throw New SecurityException(Utils.GetResource("CanArm"))
            End If

            Dim currentEcu As ECU
            For Each currentEcu In Me.Parent.ECUs
                Comms.CreateFloorSecurePackage(Me, currentEcu, PackageType.SecureFloor)
            Next

            'Generate system transaction
            Dim s As New SystemTransaction(SystemTransactionType.Armed, "Secure Floor Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
            s.Save()
        End If
    End Sub
    Public Sub RevertToTimeZoneAssigned()
        If DAL.DatabaseState.CanConnect() = True Then
            If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") = False Then
                Throw New SecurityException(Utils.GetResource("RevertToSchedule"))
            End If
            For Each currentEcu As ECU In Me.Parent.ECUs()
                If Equals(Me.AssignedTimeZone, TimeZone.NotApplicable) Then
                    Comms.CreateFloorSecurePackage(Me, currentEcu, PackageType.SecureFloor)
                    Dim s As New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
                    s.Save()
                Else
                    Dim tzStatus As TimeZoneStatus = currentEcu.TimeZonesStatus.ToList().Find(Function(tz) tz.TimeZoneSetting.TimeZone.ID = Me.AssignedTimeZone.ID)
                    If tzStatus IsNot Nothing Then
                        If tzStatus.Status = True Then
                            Comms.CreateFloorSecurePackage(Me, currentEcu, PackageType.UnsecureFloor)
                            Dim s As New SystemTransaction(SystemTransactionType.Disarmed, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
                            s.Save()
                        ElseIf tzStatus.Status = False Then
                            Comms.CreateFloorSecurePackage(Me, currentEcu, PackageType.SecureFloor)
                            Dim s As New SystemTransaction(SystemTransactionType.Armed, "Revert To Assigned Schedule Attempted", New List(Of Object)({Me}), Me.Parent.Parent, "", Nothing)
                            s.Save()
                        End If
                    End If
                End If
            Next
        End If
    End Sub

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(PhysicalFloorNumberEventArgs)
        OnPropertyChanged(DestinationFrontOnModeEventArgs)
        OnPropertyChanged(DestinationRearOnModeEventArgs)
        OnPropertyChanged(DestinationFrontOffModeEventArgs)
        OnPropertyChanged(DestinationRearOffModeEventArgs)
    End Sub

#End Region

End Class
