Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Security
Imports System.Threading
Imports System.Data.Common
Imports Valvivio.DAL

Public Class EPlexGroupAccessLevelList
    Inherits HelperClasses.MTObservableCollection(Of EPlexGroupAccessLevel)
    Implements IDisposable

#Region " Private Fields "

    Private _parent As Site
    Private _refreshTimer As Timers.Timer
    Private _wasModified As Boolean = False
    Private _previousMaxRowVersion As Long = -1
    Private _modifiedDoorGroups As New List(Of Guid)
    Private disposedValue As Boolean

#End Region

#Region " Public Properties "

    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

#End Region

#Region " Private Properties "

    Private ReadOnly Property RefreshTimer() As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                ' Timers.Timer raises Elapsed on a thread-pool thread and repeats, so Refresh
                ' runs off the UI thread on every tick.
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region " Constructors "

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.EPlexGroupAccessLevel.GetEPlexGroupAccessLevels(site))
        _parent = site

        AddHandler DAL.EPlexGroupAccessLevel.EPlexGroupAccessLevelRemoved, AddressOf Me.EPlexGroupAccessLevelRemovedHandler
        AddHandler DAL.EPlexGroupAccessLevel.EPlexGroupAccessLevelAdded, AddressOf Me.EPlexGroupAccessLevelAddedHandler

        For Each egal In Items
            AddHandler egal.PropertyChanged, AddressOf Me.PropertyWasChanged
        Next

        ' Capture the baseline after loading, so the first refresh flags only rows changed
        ' since construction.
        _previousMaxRowVersion = DAL.EPlexGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        RefreshTimer.Start()
    End Sub

#End Region

#Region " Public Methods "

    '''<summary>
    '''Saves the changes to the database
    '''</summary>
    '''<remarks></remarks>
    Public Sub Save()
        ' The thread principal must be a ValvivioPrincipal. Otherwise currentPrincipal is
        ' Nothing and the role check fails with an exception.
        Dim currentPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        'Check if the current user has the rights to edit
        If Not currentPrincipal.IsInRole("Edit-GroupAccessLevels") Then
            Throw New SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("GroupAccessLevels")))
        End If

        Dim errors As New List(Of ValvivioValidationError)

        If Not Validate(errors) Then
            Throw New ValvivioValidationException(errors)
        End If

        ' PreSave runs only after validation succeeds. It also runs when the database cannot
        ' be reached.
        PreSave()

        Dim saved As Boolean = False

        ' With no connection nothing is written, saved stays False and all pending changes are
        ' kept.
        If DatabaseState.CanConnect Then
            Try
                Using connection As DbConnection = GetNewConnection()
                    connection.Open()
                    Using transaction As DbTransaction = connection.BeginTransaction
                        Try
                            Save(transaction)
                            transaction.Commit()
                            saved = True
                        Catch dbcx As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            transaction.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch sx As SqlClient.SqlException
                ErrorManagement.LogError(sx.ToString)
                ' Clearing CanConnect makes later saves skip the database. The method returns
                ' without an error, and changes stay pending.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If


        ' Changes are accepted and reloaded only after a successful commit. After a rollback
        ' the edits stay in memory so they can be retried.
        If saved = True Then
            AcceptChanges()
            Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Saves the changes to the database
    ''' </summary>
    ''' <param name="transaction">The transaction by which to save the items in the database</param>
    ''' <remarks></remarks>
    Friend Sub Save(ByVal transaction As DbTransaction)

        ' Logging for every item is written in the same transaction, before the site rows are
        ' saved.
        For Each egal In Items
            egal.SystemLogging(transaction)
        Next

        ' Doors of modified items are marked dirty inside the same transaction as the save, so
        ' a rollback drops the mark together with the data.
        For Each dt In (From x In Items Where x.WasModified Group By egal = x Into Group Select egal.EPlexDoor)
            Valvivio.DAL.DeviceStatus.MarkEPlexDoorDirty(dt, transaction)
        Next

        DAL.EPlexGroupAccessLevel.Save(_parent.ID, transaction)

    End Sub
    Friend Sub PreSave()
        For Each egal In Items
            egal.PreSave()
        Next
    End Sub

    ''' <summary>
    ''' Unlike the site save, this neither writes logging nor marks the door dirty. It saves
    ''' only the items of one door, inside the caller's transaction.
    ''' </summary>
    Friend Sub Save(ByVal epd As EPlexDoor, ByVal transaction As DbTransaction)
        For Each egal In (From x In Items Where x.EPlexDoorID = epd.ID Select x)
            egal.PreSave()
            egal.Save(transaction)
        Next
    End Sub


    '''<summary>
    '''Re-populates the collection with items from database.
    '''</summary>
    '''<remarks></remarks>
    Public Sub Refresh(Optional keepChanges As Boolean = False)
        'Load the items from the database
        Dim had_changes = _wasModified
        ' If the connection is lost, the baseline row version is not advanced, so the next
        ' refresh checks the same rows again.
        Try
            DAL.EPlexGroupAccessLevel.Populate(_parent, keepChanges, Nothing)
        Catch ex As ValvivioDatabaseConnectionLostException
            'just return... the changes will exist but won't be refreshed...
            Exit Sub
        End Try


        For Each egal In Items
            'refresh the items with new modifications
            egal.CheckForChanges(_previousMaxRowVersion)
        Next
        ' The baseline is taken after each item has been compared with the old one; the next
        ' refresh only flags rows newer than this.
        _previousMaxRowVersion = DAL.EPlexGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        ' Populate and the DAL handlers change Items directly, which raises no per-item
        ' notifications, so a single Reset tells bound views to reload.
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))

        ' Populate can raise PropertyChanged on items, which sets _wasModified, so the earlier
        ' flag is restored when changes are kept.
        If keepChanges Then
            _wasModified = had_changes
        Else
            _wasModified = False
            _modifiedDoorGroups.Clear()
        End If

    End Sub

    Public Sub Refresh(ByVal DG As DoorGroup, Optional keepChanges As Boolean = False)
        'Load the items from the database
        Dim had_changes = _wasModified
        Try
            DAL.EPlexGroupAccessLevel.Populate(_parent, keepChanges, DG.AssignedDoors)
        Catch ex As ValvivioDatabaseConnectionLostException
            'just return... the changes will exist but won't be refreshed...
            Exit Sub
        End Try


        For Each egal In Items
            'refresh the items with new modifications
            egal.CheckForChanges(_previousMaxRowVersion)
        Next
        _previousMaxRowVersion = DAL.EPlexGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))

        If keepChanges Then
            _wasModified = had_changes
        Else
            _wasModified = False
            _modifiedDoorGroups.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Creates an EPlexGroupAccessLevel for each group in a site
    ''' </summary>
    ''' <param name="epd">The EPlexDoor to which the new access levels will be applied</param>
    ''' <remarks></remarks>
    Friend Sub CreateGroupAccessLevels(ByVal epd As EPlexDoor)
        If _parent.Groups IsNot Nothing Then
            For Each grp In _parent.Groups
                ' One access level is added per group of the site. A site without groups gets
                ' none.
                Add(New EPlexGroupAccessLevel(epd, grp, _parent))
            Next
        End If

        For Each egal In Items
            RemoveHandler egal.PropertyChanged, AddressOf Me.PropertyWasChanged
            AddHandler egal.PropertyChanged, AddressOf Me.PropertyWasChanged
        Next
    End Sub

    Friend Sub AcceptChanges(ByVal DG As DoorGroup)

        ' This does not clear _wasModified.
        DAL.EPlexGroupAccessLevel.AcceptChanges(DG.AssignedDoors)
        _modifiedDoorGroups.Clear()

    End Sub

    ''' <summary>
    ''' Accepts modifications and sets status to unchanged.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AcceptChanges(rows As List(Of DataRow))

        DAL.EPlexGroupAccessLevel.AcceptChanges(rows.ToArray)
        _modifiedDoorGroups.Clear()

    End Sub

    ''' <summary>
    ''' Accepts modifications and sets status to unchanged.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Sub AcceptChanges()
        'accept changes for every row...
        For Each egal In Items
            egal.SystemLoggingAccept()
        Next
        ' Logging state is accepted first, then the site's rows.
        DAL.EPlexGroupAccessLevel.AcceptChanges(_parent.ID)
        _modifiedDoorGroups.Clear()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Cancels all modifications and reverts to previous state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges()
        For Each egal In Items
            egal.RejectChanges()
        Next

        For Each item In Items
            item.SystemLoggingReject()
        Next

        _modifiedDoorGroups.Clear()
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Cancels all modifications and reverts to previous state.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub RejectChanges(ByVal epd As EPlexDoor)
        Dim hadChanges = _wasModified
        ' The matches are copied first, so the loop does not enumerate Items while it may
        ' change.
        For Each egal In (From x In Items Where Equals(x.EPlexDoorID, epd.ID) Select x).ToArray
            egal.RejectChanges()
        Next
        _modifiedDoorGroups.Clear()
        ' Other doors may still have changes, so the flag is kept as it was.
        _wasModified = hadChanges
    End Sub

    ''' <summary>
    ''' Deletes all the egals for a given epd from database
    ''' </summary>
    ''' <param name="epd">The EPlexDoor for which the datarows will be removed</param>
    ''' <returns>A list of all the datarows that need to be deleted</returns>
    ''' <remarks></remarks>
    Protected Friend Function Delete(ByVal epd As EPlexDoor) As List(Of DataRow)
        Dim rowsToDelete As New List(Of DataRow)

        ' Copied to an array because Items.Remove below changes the collection.
        For Each egal In (From x In Items Where Equals(x.EPlexDoorID, epd.ID) Select x).ToArray
            ' New items were never stored, so they are only dropped from memory. Stored items
            ' add their rows for the caller to delete.
            If egal.IsNew Then
                Items.Remove(egal)
            Else
                egal.Delete(rowsToDelete)
            End If
        Next

        Return rowsToDelete
    End Function

    ''' <summary>
    ''' Deletes all the egals for a given site from database
    ''' </summary>
    ''' <returns>A list of all the datarows that need to be deleted</returns>
    ''' <remarks></remarks>
    Friend Function Delete() As List(Of DataRow)
        Dim rowsToDelete As New List(Of DataRow)

        For Each egal In Items.ToList
            If egal.IsNew Then
                Items.Remove(egal)
            Else
                egal.Delete(rowsToDelete)
            End If
        Next

        Return rowsToDelete
    End Function

    Friend Sub Delete(ByVal transaction As DbTransaction)
        Dim rowsToDelete As New List(Of DataRow)

        For Each egal In Items.ToList
            If egal.IsNew Then
                Items.Remove(egal)
            Else
                egal.Delete(rowsToDelete)
            End If
        Next

        ' All rows of the site are deleted in the transaction, and the collected rows are then
        ' accepted.
        DAL.EPlexGroupAccessLevel.DeleteBySite(_parent.ID, transaction)
        DAL.EPlexGroupAccessLevel.AcceptChanges(rowsToDelete.ToArray)
    End Sub

    ''' <summary>
    ''' Handles adding egals to the collection
    ''' </summary>
    ''' <param name="row">The datarow that was added</param>
    ''' <remarks></remarks>
    Private Sub EPlexGroupAccessLevelAddedHandler(ByVal row As DataRow)
        ' The DAL events are shared by all sites, so rows for other sites are ignored.
        If Equals(row.Item("Site_ID"), _parent.ID) Then
            Dim egal As New EPlexGroupAccessLevel(row, _parent)
            AddHandler egal.PropertyChanged, AddressOf Me.PropertyWasChanged
            ' Items.Add bypasses the collection's own change notification.
            Me.Items.Add(egal)
        End If
    End Sub

    ''' <summary>
    ''' Handles removing egals from the collection
    ''' </summary>
    ''' <param name="row">The datarow that was removed</param>
    ''' <remarks></remarks>
    Private Sub EPlexGroupAccessLevelRemovedHandler(ByVal row As DataRow)
        ' A removed row is deleted, and a deleted DataRow only exposes its Original values, so
        ' the site is read from that version.
        If Equals(row.Item("Site_ID", DataRowVersion.Original), Me._parent.ID) Then
            'loop through the collection until we find the right item
            For index As Integer = 0 To Items.Count - 1
                                             Try
                                                 If Me(index).Equals(row) Then
                                                     Items.RemoveAt(index)
                                                     Exit For
                                                 End If
                                             Catch ex As ArgumentOutOfRangeException
                                                 ' Out-of-range indexes are logged, not rethrown.
                                                 ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                             End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' With no list passed in, errors go to a local list and only the return value reports
    ''' them.
    ''' </summary>
    Public Function Validate(Optional validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean

        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)()
        End If

        'checking for total number of groups in a site
        For Each epd In (From x In Items Select ds = x.EPlexDoor Group By ds Into epds = Group Select ds)
            With _parent
                ' The limit is per door: count the credentials reachable through the groups on
                ' that door whose time zone is not NotApplicable. More than 9998 on an
                ' EPlex7900, or more than 2998 on any other model, adds an error.
                If DAL.EPlexGroupAccessLevel.CredentialsWithEPlexGroupAccess(_parent, (From x In Items Where x.EPlexDoor.Equals(epd) AndAlso Not x.TimeZone.Equals(TimeZone.NotApplicable) Select x.Group).ToList) > If(epd.LockModel = Enums.EPlexLocks.EPlex7900, EPlexDoor.MaxCredntialsPer7900Lock, EPlexDoor.MaxCredentialsPerLock) Then
                    validationErrors.Add(New ValvivioValidationError(epd, New String() {"EPlexDoor"}, If(epd.LockModel = Enums.EPlexLocks.EPlex7900, GetDataValidationResource("EPlex10000Max"), GetDataValidationResource("EPlex3000Max"))))
                End If

            End With
        Next

        For Each egal In Items
            egal.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0

    End Function

    Friend Sub ResetModifiedRowsThatWereDeleted(ByVal DG As DoorGroup)

        DAL.EPlexGroupAccessLevel.ResetModifiedRowsThatWereDeleted(DG.AssignedDoors)

    End Sub

#End Region

#Region " Private Methods "
    ''' <summary>
    ''' This is the OnTimer event of the RefreshTime, which occurs every N seconds specified in the ApplicationSettings.RefreshTime (milliseconds)
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <remarks></remarks>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        'Refresh the list
        Refresh(True)
        'Restart the timer
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' Determines if ANY item in the collection was modified.  I don't love doing it like this, but it's better than
    ''' having to loop through the items every time I need to check for a change, and there shouldn't have to loop at
    ''' all most of the time.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' LastRefreshed is set by refreshing, not by edits, so it must not mark the collection
        ' as modified.
        If e.PropertyName <> "LastRefreshed" Then
            Dim egal As EPlexGroupAccessLevel = TryCast(sender, EPlexGroupAccessLevel)
            If egal IsNot Nothing Then
                ' Each door group ID is stored once. The item's door must have a Parent.
                If Not _modifiedDoorGroups.Contains(egal.EPlexDoor.Parent.ID) Then
                    _modifiedDoorGroups.Add(egal.EPlexDoor.Parent.ID)
                End If
            End If
            _wasModified = True
        End If
    End Sub

#End Region

#Region "IDisposable Support"
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Stops the periodic refresh.
                RefreshTimer.Dispose()
                RemoveHandler DAL.EPlexGroupAccessLevel.EPlexGroupAccessLevelRemoved, AddressOf Me.EPlexGroupAccessLevelRemovedHandler
                RemoveHandler DAL.EPlexGroupAccessLevel.EPlexGroupAccessLevelAdded, AddressOf Me.EPlexGroupAccessLevelAddedHandler
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
