Imports System.ComponentModel
Imports System.Timers

''' <summary>
''' The floor access levels of one site: one for each floor of its banks and each of its groups.
''' </summary>
Public Class ElevatorGroupAccessLevelList
    Inherits HelperClasses.MTObservableCollection(Of ElevatorGroupAccessLevel)

    Private ReadOnly _parent As Site
    Private _wasModified As Boolean
    Private _previousMaxRowVersion As Long = -1

    Private _refreshTimer As Timer
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.ElevatorGroupAccessLevel.GetElevatorGroupAccessLevels(site))
        _parent = site
        AddHandler DAL.ElevatorGroupAccessLevel.ElevatorGroupAccessLevelAdded, AddressOf AddedHandler
        AddHandler DAL.ElevatorGroupAccessLevel.ElevatorGroupAccessLevelRemoved, AddressOf RemovedHandler
        For Each egal In Items
            AddHandler egal.PropertyChanged, AddressOf PropertyWasChanged
        Next
        _previousMaxRowVersion = DAL.ElevatorGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)
        RefreshTimer.Start()
    End Sub

#Region " Create "
    ''' <summary>
    ''' Adds a level for each floor of a new bank and each group of the site.
    ''' </summary>
    Friend Sub CreateGroupAccessLevels(ByVal bank As Bank)
        AdditionalFloors(bank.Floors.ToList)
    End Sub

    ''' <summary>
    ''' Adds a level for each of the given floors and each group of the site.
    ''' </summary>
    Friend Sub AdditionalFloors(ByVal floors As List(Of Floor))
        For Each f In floors
            For Each g As Group In _parent.Groups
                If Not Items.Any(Function(x) x.FloorID = f.ID AndAlso Object.Equals(x.Group, g)) Then
                    Dim egal As New ElevatorGroupAccessLevel(f, g, _parent)
                    AddHandler egal.PropertyChanged, AddressOf PropertyWasChanged
                    Add(egal)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Takes out the levels of floors removed from a bank; saved ones are marked deleted.
    ''' </summary>
    Friend Sub RemovalOfFloors(ByVal floors As List(Of Floor))
        Dim ids = floors.Select(Function(f) f.ID).ToList
        For Each egal In Items.Where(Function(x) ids.Contains(x.FloorID)).ToList
            If Not egal.IsNew Then egal.Delete()
            MyBase.Remove(egal)
        Next
    End Sub
#End Region

#Region " Save "
    Public Sub Save()
        If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-GroupAccessLevels") Then
            Throw New Security.SecurityException(String.Format(Utils.GetResource("NoPermissionToEdit"), Utils.GetResource("GroupAccessLevels")))
        End If
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then Return
        For Each egal In Items
            egal.PreSave()
        Next
        Using cn As DbConnection = DAL.Common.GetNewConnection()
            cn.Open()
            Using transaction As DbTransaction = cn.BeginTransaction
                Try
                    Save(transaction)
                    transaction.Commit()
                Catch ex As DBConcurrencyException
                    transaction.Rollback()
                    Throw New ValvivioConcurrencyException
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    transaction.Rollback()
                    Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                End Try
            End Using
        End Using
        AcceptChanges()
        Refresh(False)
    End Sub

    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each egal In Items
            egal.SystemLogging(transaction)
        Next
        DAL.ElevatorGroupAccessLevel.Save(_parent.ID, transaction)
    End Sub

    ''' <summary>
    ''' Deletes, in the database, the levels of floors that no bank holds any more.
    ''' </summary>
    Friend Sub RemoveFloors(ByVal transaction As DbTransaction, ByVal floors As List(Of Floor))
        DAL.ElevatorGroupAccessLevel.RemoveFloors(transaction, _parent.ID)
    End Sub

    ''' <summary>
    ''' Inserts, in the database, the missing levels of the bank's floors with the site's default
    ''' schedule.
    ''' </summary>
    Friend Sub AddFloors(ByVal bank As Bank, ByVal transaction As DbTransaction)
        DAL.ElevatorGroupAccessLevel.AddFloors(transaction, bank.ID, CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID)
    End Sub

    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each egal In Items
            egal.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function
#End Region

#Region " Accept / Reject / Refresh "
    Friend Sub AcceptChanges()
        For Each egal In Items
            egal.SystemLoggingAccept()
        Next
        DAL.ElevatorGroupAccessLevel.AcceptChanges(_parent.ID)
        _wasModified = False
    End Sub

    Friend Sub AcceptChanges(ByVal bank As Bank)
        DAL.ElevatorGroupAccessLevel.AcceptChanges(bank.Floors)
    End Sub

    Public Sub RejectChanges()
        For Each egal In Items.ToList
            egal.RejectChanges()
            egal.SystemLoggingReject()
        Next
        _wasModified = False
    End Sub

    Public Sub RejectChanges(ByVal bank As Bank)
        Dim ids = bank.Floors.Select(Function(f) f.ID).ToList
        For Each egal In Items.Where(Function(x) ids.Contains(x.FloorID)).ToList
            egal.RejectChanges()
        Next
        DAL.ElevatorGroupAccessLevel.ResetModifiedRowsThatWereDeleted(bank.Floors)
    End Sub

    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Dim modified = _wasModified
        DAL.ElevatorGroupAccessLevel.Populate(_parent, keepChanges)
        For Each egal In Items
            egal.CheckForChanges(_previousMaxRowVersion)
        Next
        _previousMaxRowVersion = DAL.ElevatorGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        _wasModified = keepChanges AndAlso modified
    End Sub
#End Region

#Region " Handlers "
    Private Sub AddedHandler(ByVal row As DataRow)
        If Object.Equals(row("Site_ID"), _parent.ID) AndAlso Not Items.Any(Function(x) Object.Equals(x.FloorID, row("Floor_ID")) AndAlso Object.Equals(x.Group.ID, row("Group_ID"))) Then
            Dim egal As New ElevatorGroupAccessLevel(row, _parent)
            AddHandler egal.PropertyChanged, AddressOf PropertyWasChanged
            Items.Add(egal)
        End If
    End Sub

    Private Sub RemovedHandler(ByVal row As DataRow)
        If Not Object.Equals(row("Site_ID", DataRowVersion.Original), _parent.ID) Then Return
        Dim found = Items.FirstOrDefault(Function(x) x.Equals(row))
        If found IsNot Nothing Then Items.Remove(found)
    End Sub

    Private Sub PropertyWasChanged(sender As Object, e As PropertyChangedEventArgs)
        _wasModified = True
    End Sub

    Private Sub AutoRefresh(sender As Object, e As ElapsedEventArgs)
        If Not _wasModified Then Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub
#End Region

End Class
