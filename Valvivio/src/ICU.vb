Imports System.Collections.ObjectModel
Imports System.Security
Imports System.Threading

''' <summary>
''' An intrusion control unit (DSC panel): a panel with intrusion users, zones, areas and
''' partitions. Changes to its users are sent to the panel as one update-all-users package.
''' </summary>
Public Class ICU
    Inherits Panel

    ''' <summary>The number of the panel's master user, whose PIN the packages carry.</summary>
    Friend Const MasterUserNumber As Integer = 40

    Friend _wasModified As Boolean
    Private _users As ObservableCollection(Of IntrusionUser)
    Private ReadOnly _deletedUsers As New List(Of IntrusionUser)
    Private _zones As ObservableCollection(Of IntrusionZone)
    Private _areas As IntrusionAreaList
    Private _partitions As IntrusionPartitionList
    Private _usersChanged As Boolean
    Private ReadOnly _commsRows As New List(Of DataRow)
    Private _savedSystemTransaction As SystemTransaction
    Private _deletedSystemTransaction As SystemTransaction

#Region " Constructors "
    Protected Friend Sub New(ByVal row As DataRow, ByVal parent As Site)
        MyBase.New(row, parent)
    End Sub

    ''' <summary>
    ''' A new intrusion panel, with its master user.
    ''' </summary>
    Protected Friend Sub New(ByVal parent As Site, ByVal type As Enums.PanelType)
        MyBase.New(parent, type)
        _users = New ObservableCollection(Of IntrusionUser)
        _zones = New ObservableCollection(Of IntrusionZone)
        Users.Add(New IntrusionUser(Me, Utils.GetEnumResource("Master"), MasterUserNumber, 1234, 0))
        _wasModified = True
    End Sub
#End Region

#Region " Children "
    Public ReadOnly Property Users As ObservableCollection(Of IntrusionUser)
        Get
            If _users Is Nothing Then
                _users = DAL.IntrusionUser.GetIntrusionUsers(Me)
            End If
            If Not _usersHooked Then
                AddHandler _users.CollectionChanged, AddressOf UsersChanged
                _usersHooked = True
            End If
            Return _users
        End Get
    End Property
    Private _usersHooked As Boolean

    Private Sub UsersChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing Then
            For Each u As IntrusionUser In e.OldItems
                If Not u.IsNew AndAlso Not _deletedUsers.Contains(u) Then _deletedUsers.Add(u)
            Next
        End If
        _usersChanged = True
        If Not IsRefreshing Then _wasModified = True
    End Sub

    Public ReadOnly Property Zones As ObservableCollection(Of IntrusionZone)
        Get
            If _zones Is Nothing Then _zones = DAL.IntrusionZone.GetIntrusionZones(Me)
            Return _zones
        End Get
    End Property

    Public ReadOnly Property Areas As IntrusionAreaList
        Get
            If _areas Is Nothing Then _areas = New IntrusionAreaList(Me)
            Return _areas
        End Get
    End Property

    Public ReadOnly Property Partitions As IntrusionPartitionList
        Get
            If _partitions Is Nothing Then _partitions = New IntrusionPartitionList(Me)
            Return _partitions
        End Get
    End Property

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified OrElse MyBase.WasModified
        End Get
    End Property
#End Region

#Region " Save "
    Public Overloads Sub Save()
        If Not WasModified Then Return
        Dim errors As New List(Of ValvivioValidationError)
        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        Dim committed As Boolean = False
        Using connection As DbConnection = DAL.Common.GetNewConnection()
            connection.Open()
            Using transaction As DbTransaction = connection.BeginTransaction
                Try
                    Save(transaction)
                    transaction.Commit()
                    committed = True
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException()
                Catch ex As ItemAlreadyDeleted
                    transaction.Rollback()
                    Throw
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        If committed Then
            AcceptChanges()
            Refresh()
        End If
    End Sub

    Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        If Not WasModified Then Return
        Dim transactionType = If(_row.RowState = DataRowState.Detached, Enums.SystemTransactionType.Created, If(_row.RowState = DataRowState.Deleted, Enums.SystemTransactionType.Deleted, Enums.SystemTransactionType.Updated))
        Dim isDeleted = _row.RowState = DataRowState.Deleted
        Save(_wasModified, transaction)
        If Not isDeleted Then
            If _users IsNot Nothing Then
                For Each u In _deletedUsers
                    u.Delete()
                    u.Save(transaction)
                Next
                For Each u In _users
                    u.Save(transaction)
                Next
            End If
            If _zones IsNot Nothing Then
                For Each z In _zones
                    z.Save(transaction)
                Next
            End If
            If _areas IsNot Nothing Then _areas.Save(transaction)
            If _partitions IsNot Nothing Then _partitions.Save(transaction)
            If _usersChanged AndAlso Not Object.Equals(Status, Enums.PanelStatus.Disabled) Then
                _commsRows.Add(Comms.CreateDSCUpdateAllUsersPackageRow(Me))
            End If
            For Each row In _commsRows
                DAL.ServerPackage.Add(row)
                DAL.ServerPackage.Save(row, transaction)
            Next
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        ElseIf _propertyHistory.Count > 0 Then
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(transactionType, New List(Of Object) From {Me}, _propertyHistory, CType(Parent, Site))
            _savedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        _wasModified = True
        If _deletedSystemTransaction Is Nothing Then _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Deleted, New List(Of Object) From {Me}, Nothing, CType(Parent, Site))
        If _users IsNot Nothing Then
            For Each u In _users
                u.Delete()
            Next
        End If
        If _zones IsNot Nothing Then
            For Each z In _zones
                z.Delete()
            Next
        End If
        MyBase.Delete()
    End Sub

    ''' <summary>
    ''' Marks the panel deleted; with saveDelete the delete is written at once.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal saveDelete As Boolean)
        Delete()
        If saveDelete Then Save()
    End Sub

    Friend Overrides Sub AcceptChanges()
        MyBase.AcceptChanges()
        If _users IsNot Nothing Then
            For Each u In _deletedUsers
                u.AcceptChanges()
            Next
            For Each u In _users
                u.AcceptChanges()
            Next
        End If
        If _zones IsNot Nothing Then
            For Each z In _zones
                z.AcceptChanges()
            Next
        End If
        If _areas IsNot Nothing Then _areas.AcceptChanges()
        If _partitions IsNot Nothing Then _partitions.AcceptChanges()
        For Each row In _commsRows
            DAL.ServerPackage.AcceptChanges(row)
        Next
        _commsRows.Clear()
        _deletedUsers.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.AcceptChanges()
        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.AcceptChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _propertyHistory.Clear()
        _usersChanged = False
        _wasModified = False
    End Sub

    Public Overrides Sub RejectChanges()
        MyBase.RejectChanges()
        For Each row In _commsRows
            DAL.ServerPackage.RejectChanges(row)
        Next
        _commsRows.Clear()
        If _savedSystemTransaction IsNot Nothing Then _savedSystemTransaction.RejectChanges()
        _savedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _users = Nothing
        _usersHooked = False
        _zones = Nothing
        _deletedUsers.Clear()
        If _areas IsNot Nothing Then _areas.RejectChanges()
        If _partitions IsNot Nothing Then _partitions.RejectChanges()
        _usersChanged = False
        _wasModified = False
    End Sub

    Public Overrides Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)
        If Not (keepChanges AndAlso _usersChanged) Then
            If _users IsNot Nothing Then RemoveHandler _users.CollectionChanged, AddressOf UsersChanged
            _users = Nothing
            _usersHooked = False
        End If
        _zones = Nothing
        If _areas IsNot Nothing Then _areas.Refresh(keepChanges)
        If _partitions IsNot Nothing Then _partitions.Refresh(keepChanges)
    End Sub

    Public Overrides Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        RefreshPanel(keepChanges, WasModified)
        RefreshChildren(keepChanges)
    End Sub
#End Region

#Region " Panel commands "
    Public Overrides Sub PanelUpload(ByVal type As Enums.UploadType)
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing OrElse (Not principal.IsInRole("Master") AndAlso Not principal.IsInRole("Administrator")) Then Throw New SecurityException
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        If type = Enums.UploadType.FullUpload OrElse type = Enums.UploadType.HardwareSettingsUpload Then
            Comms.CreateDSCClockSyncPackage(Me)
            Comms.CreateDSCStatusRequestPackage(Me)
        End If
        If type = Enums.UploadType.FullUpload OrElse type = Enums.UploadType.AllCredentialsUpload Then
            Comms.CreateDSCUpdateAllUsersPackage(Me)
        End If
        Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Attempt, Utils.GetEnumResource(type), New List(Of Object)({Me}), DirectCast(Parent, Site))
        transaction.Save()
    End Sub

    Public Overrides Function SyncClock() As Guid
        SyncClock = Comms.CreateDSCClockSyncPackage(Me)
        Dim transaction As New SystemTransaction(Enums.SystemTransactionType.Attempt, "Sync Clock", New List(Of Object)({Me}), DirectCast(Parent, Site))
        transaction.Save()
    End Function
#End Region

End Class
