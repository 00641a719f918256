' Keeps a site's group access levels as an observable collection loaded from the data layer, keeps
' it in step with the database, and writes edits back. The constructor fills it, subscribes to the
' data layer's row added and removed events and to each item's PropertyChanged, records the site's
' highest row version, and starts a timer that calls Refresh(True) on every tick.
' PropertyWasChanged feeds _wasModified and _modifiedDoorGroups, which Refresh, AcceptChanges and
' RejectChanges clear or restore. Save checks the role and validation, runs PreSave, and saves
' inside one transaction; only after a commit does it accept changes and reload. Dispose detaches
' the data-layer handlers and the timer.
Imports System.Collections.Specialized
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Timers
Imports Valvivio.DAL
Imports Valvivio.HelperClasses

Public Class BestGroupAccessLevelList
    Inherits MTObservableCollection(Of BestGroupAccessLevel)
    Implements IDisposable
    Private _parent As Site
    Private _refreshTimer As Timer
    ''' <summary>
    ''' Set to True by any item property change other than LastRefreshed, and cleared by
    ''' AcceptChanges(), RejectChanges() and Refresh without keepChanges.
    ''' </summary>
    Private _wasModified As Boolean = False
    ''' <summary>
    ''' Stays -1 until the constructor reads the site's highest row version. It is handed to each
    ''' item's CheckForChanges and replaced after every refresh, so each refresh compares against
    ''' the state read by the one before.
    ''' </summary>
    Private _previousMaxRowVersion As Long = -1
    ''' <summary>
    ''' Holds the IDs of the door groups (BestDoor.Parent) whose items have changed, each at most
    ''' once.
    ''' </summary>
    Private _modifiedDoorGroups As New List(Of Guid)

#Region "Properties"
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    ''' <summary>
    ''' The timer is created on first use, so its interval is ApplicationSettings.RefreshTime at
    ''' that moment, and Elapsed is wired only here, once. A System.Timers.Timer raises Elapsed on a
    ''' thread-pool thread, so AutoRefresh runs off the caller's thread.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf Me.AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
#End Region

#Region "Constructor"
    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.BestGroupAccessLevel.GetBestGroupAccessLevels(site))
        _parent = site

        AddHandler DAL.BestGroupAccessLevel.BestGroupAccessLevelRemoved, AddressOf BestGroupAccessLevelRemovedHandler
        AddHandler DAL.BestGroupAccessLevel.BestGroupAccessLevelAdded, AddressOf BestGroupAccessLevelAddedHandler

        ' Only the items loaded here are wired; later items get their handler in
        ' CreateGroupAccessLevels or BestGroupAccessLevelAddedHandler.
        For Each i As BestGroupAccessLevel In MyBase.Items
            AddHandler i.PropertyChanged, AddressOf PropertyWasChanged
        Next

        _previousMaxRowVersion = DAL.BestGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        ' The timer starts only after the baseline row version is stored, so the first automatic
        ' refresh has a value to compare against.
        RefreshTimer.Start()
    End Sub

#End Region

#Region "Methods"

#Region "Normal"
    Public Sub Save()
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-GroupAccessLevels") Then
            Throw New Security.SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("GroupAccessLevels")))
        End If

        Dim errors As New List(Of ValvivioValidationError)
        If Not Validate(errors) Then
            Throw New ValvivioValidationException(errors)
        End If

        PreSave()
        Dim success As Boolean = False

        ' When the database is already marked unreachable, nothing is written, success stays
        ' False, and pending edits remain.
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using con As DbConnection = DAL.Common.GetNewConnection
                    con.Open()
                    Using trans As DbTransaction = con.BeginTransaction
                        Try
                            Save(trans)
                            trans.Commit()
                            success = True
                        Catch ex As Data.DBConcurrencyException
                            trans.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                            trans.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ErrorManagement.LogError(ex.ToString)
                'Database is not availed.
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If

        If success Then
            AcceptChanges()
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Writes a log entry for each item, then lets the data layer save all of the site's rows. The
    ''' caller owns the transaction and decides whether to commit or roll back.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each child In MyBase.Items
            child.SystemLogging(transaction)
        Next

        For Each DG In (From x In MyBase.Items Where x.WasModified Group By bgal = x Into gGroups = Group Select bgal.BestDoor)
        Next

        DAL.BestGroupAccessLevel.Save(_parent.ID, transaction)
    End Sub
    Friend Sub PreSave()
        For Each bgal In MyBase.Items
            bgal.PreSave()
        Next
    End Sub

    ''' <summary>
    ''' Saves only the items whose BestDoorID matches the door, running each item's PreSave just
    ''' before its own Save.
    ''' </summary>
    Friend Sub Save(ByVal door As BestDoor, ByVal transaction As DbTransaction)
        For Each accessLevel As BestGroupAccessLevel In (From bgal In MyBase.Items Where bgal.BestDoorID = door.ID Select bgal)
            accessLevel.PreSave()
            accessLevel.Save(transaction)
        Next
    End Sub

    ''' <summary>
    ''' Reloads the site's rows and lets each item compare itself against the previous row version.
    ''' It then stores the new maximum and raises Reset and Count so bound views rebuild. A lost
    ''' connection ends it early and leaves the flags and the baseline untouched.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        ' Any PropertyChanged raised during the reload or CheckForChanges sets _wasModified
        ' through PropertyWasChanged. With keepChanges, the saved value, or a row edited in the
        ' meantime, restores the true state.
        Dim tmp As Boolean = _wasModified

        Try
            DAL.BestGroupAccessLevel.Populate(_parent, keepChanges, Nothing)
        Catch ex As ValvivioDatabaseConnectionLostException
            Exit Sub
        End Try

        For Each bgal As BestGroupAccessLevel In MyBase.Items
            bgal.CheckForChanges(_previousMaxRowVersion)
        Next

        _previousMaxRowVersion = DAL.BestGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        MyBase.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        MyBase.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Count"))

        If keepChanges Then
            _wasModified = tmp OrElse MyBase.Items.Any(Function(x) x.WasModified)
        Else
            _wasModified = False
            _modifiedDoorGroups.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Same as Refresh, except that Populate only reloads the rows of the group's assigned doors.
    ''' CheckForChanges still runs on every item, and the baseline is still taken for the whole
    ''' site. With keepChanges, only the saved flag is restored; the items' own WasModified is not
    ''' checked.
    ''' </summary>
    Public Sub Refresh(ByVal DG As BestDoorGroup, Optional ByVal keepChanges As Boolean = False)
        Dim tmp As Boolean = _wasModified

        Try
            DAL.BestGroupAccessLevel.Populate(_parent, keepChanges, DG.AssignedDoors)
        Catch ex As ValvivioDatabaseConnectionLostException
            Exit Sub
        End Try

        For Each bgal As BestGroupAccessLevel In MyBase.Items
            bgal.CheckForChanges(_previousMaxRowVersion)
        Next

        _previousMaxRowVersion = DAL.BestGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        MyBase.OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        MyBase.OnPropertyChanged(New System.ComponentModel.PropertyChangedEventArgs("Count"))

        If keepChanges Then
            _wasModified = tmp
        Else
            _wasModified = False
            _modifiedDoorGroups.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Adds one new item for the door for each group of the site, or none when the site has no
    ''' groups. Removing a handler before adding it leaves every item with exactly one
    ''' PropertyWasChanged handler, including items that were already wired.
    ''' </summary>
    Friend Sub CreateGroupAccessLevels(ByVal door As BestDoor)
        If _parent.Groups IsNot Nothing Then
            For Each g As Group In _parent.Groups
                MyBase.Add(New BestGroupAccessLevel(door, g, _parent))
            Next
        End If

        For Each bgal As BestGroupAccessLevel In MyBase.Items
            RemoveHandler bgal.PropertyChanged, AddressOf PropertyWasChanged
            AddHandler bgal.PropertyChanged, AddressOf PropertyWasChanged
        Next
    End Sub

    ''' <summary>
    ''' Accepts only the rows of the group's doors. It clears all recorded door groups but leaves
    ''' _wasModified as it was.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal DG As BestDoorGroup)
        DAL.BestGroupAccessLevel.AcceptChanges(DG.AssignedDoors)
        _modifiedDoorGroups.Clear()
    End Sub
    Friend Sub AcceptChanges(ByVal rows As List(Of DataRow))
        DAL.BestGroupAccessLevel.AcceptChanges(rows.ToArray)
        _modifiedDoorGroups.Clear()
    End Sub
    ''' <summary>
    ''' Accepts the logging state of each item first, then accepts every row of the site in the data
    ''' layer.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each g In MyBase.Items
            g.SystemLoggingAccept()
        Next

        DAL.BestGroupAccessLevel.AcceptChanges(_parent.ID)
        _modifiedDoorGroups.Clear()
        _wasModified = False
    End Sub

    Public Sub RejectChanges()
        For Each bgal As BestGroupAccessLevel In MyBase.Items
            bgal.RejectChanges()
        Next

        For Each g In MyBase.Items
            g.SystemLoggingReject()
        Next

        _modifiedDoorGroups.Clear()
        _wasModified = False
    End Sub
    ''' <summary>
    ''' Rolls back only the items of one door. _wasModified is put back to its value on entry, so
    ''' property events raised during the rollback do not change it.
    ''' </summary>
    Public Sub RejectChanges(ByVal door As BestDoor)
        Dim tmp As Boolean = Me._wasModified
        Dim childrows As New List(Of DataRow)

        For Each bgal As BestGroupAccessLevel In (From x In MyBase.Items Where x.BestDoorID.Equals(door.ID) Select x).ToArray
            bgal.RejectChanges()
        Next

        _modifiedDoorGroups.Clear()
        _wasModified = tmp
    End Sub

    ''' <summary>
    ''' Items never stored are simply dropped from the list. Stored items mark their rows deleted
    ''' and add them to the returned list, which the caller accepts later. ToArray takes a snapshot,
    ''' so removing items during the loop is allowed.
    ''' </summary>
    Protected Friend Function Delete(ByVal door As BestDoor) As List(Of DataRow)
        Dim childrows As New List(Of DataRow)

        For Each bgal As BestGroupAccessLevel In (From x In MyBase.Items Where x.BestDoorID.Equals(door.ID) Select x).ToArray
            If bgal.IsNew Then
                MyBase.Items.Remove(bgal)
            Else
                bgal.Delete(childrows)
            End If
        Next

        Return childrows
    End Function

    Friend Function Delete() As List(Of DataRow)
        Dim children As New List(Of DataRow)
        For Each bgal In MyBase.Items.ToList
            If bgal.IsNew Then
                MyBase.Items.Remove(bgal)
            Else
                bgal.Delete(children)
            End If
        Next

        Return children
    End Function

    ''' <summary>
    ''' After marking the items, deletes the site's rows within the transaction and then accepts the
    ''' collected rows.
    ''' </summary>
    Friend Sub Delete(ByVal transaction As DbTransaction)
        Dim childrows As New List(Of DataRow)
        For Each bgal In MyBase.Items.ToList
            If bgal.IsNew Then
                MyBase.Items.Remove(bgal)
            Else
                bgal.Delete(childrows)
            End If
        Next

        DAL.BestGroupAccessLevel.DeleteBySite(_parent.ID, transaction)
        DAL.BestGroupAccessLevel.AcceptChanges(childrows.ToArray)
    End Sub

#Region "Event Handlers"
    ''' <summary>
    ''' Only rows for this site become items. They are added through Items, not through Add, so no
    ''' collection event is raised for them here.
    ''' </summary>
    Private Sub BestGroupAccessLevelAddedHandler(ByVal row As DataRow)
        If _parent.ID.Equals(row.Item("Site_ID")) Then
            Dim bgal As New BestGroupAccessLevel(row, _parent)
            AddHandler bgal.PropertyChanged, AddressOf PropertyWasChanged
            MyBase.Items.Add(bgal)
        End If
    End Sub
    Private Sub BestGroupAccessLevelRemovedHandler(ByVal row As DataRow)
        ' Site_ID is read from the Original version because a deleted DataRow's current values
        ' can't be read. Only the first matching item is removed; an index out of range is logged
        ' and the scan goes on.
        If _parent.ID.Equals(row("Site_ID", DataRowVersion.Original)) Then
            For index As Integer = 0 To MyBase.Count - 1
                                              Try
                                                  If Me(index).Equals(row) Then
                                                      MyBase.Items.RemoveAt(index)
                                                      Exit For
                                                  End If
                                              Catch ex As ArgumentOutOfRangeException
                                                  ErrorManagement.LogError($"{ex.ToString}{Environment.NewLine}{ex.StackTrace}{Environment.NewLine}")
                                              End Try
            Next
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Checks only modified items whose TimeZone is not NotApplicable. Each row the data layer
    ''' returns becomes an error on the first item with that BestDoor, naming the door group. The
    ''' result is True only if the list ends up empty, so a caller's list that already holds errors
    ''' gives False.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If

        Dim bgals As New List(Of BestGroupAccessLevel)(From bga In MyBase.Items
                                                       Where bga.WasModified AndAlso Not bga.TimeZone.Equals(TimeZone.NotApplicable)
                                                       Select bga)

        Dim data As DataTable = DAL.BestGroupAccessLevel.NumCredentialsAccessToGroupsDT(_parent, bgals.ToList)

        For Each row In data.Rows
            Dim bestDoorID As Guid = CType(row("BestDoor_ID"), Guid)
            Dim bgal As BestGroupAccessLevel = MyBase.Items.FirstOrDefault(Function(x) x.BestDoor.ID.Equals(bestDoorID))
            If bgal IsNot Nothing Then
                Dim groupName As String = CStr(row("DoorGroupName"))
                validationErrors.Add(New ValvivioValidationError(bgal.BestDoor, {"BestDoor"}, $"{GetDataValidationResource("Best5000Max")} [{groupName}]"))
            End If
        Next

        Return validationErrors.Count = 0
    End Function

    Friend Sub ResetModifiedRowsThatWereDeleted(ByVal DG As BestDoorGroup)
        DAL.BestGroupAccessLevel.ResetModifiedRowsThatWereDeleted(DG.AssignedDoors)
    End Sub

#End Region

#Region "Helpers"
    ''' <summary>
    ''' Keeps pending edits while reloading. The interval is read again on each tick, so a new
    ''' RefreshTime takes effect from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub
    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        ' LastRefreshed is excluded because refreshing sets it, and that alone must not mark the
        ' list modified.
        If Not e.PropertyName = "LastRefreshed" Then
            'a level was changed
            Dim bgal As BestGroupAccessLevel = TryCast(sender, BestGroupAccessLevel)
            If bgal IsNot Nothing AndAlso Not _modifiedDoorGroups.Contains(bgal.BestDoor.Parent.ID) Then _modifiedDoorGroups.Add(bgal.BestDoor.Parent.ID)
            _wasModified = True
        End If
    End Sub
#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' The data-layer handlers are removed here; without this, the data layer's events keep the
    ''' list reachable and the timer keeps refreshing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler DAL.BestGroupAccessLevel.BestGroupAccessLevelRemoved, AddressOf BestGroupAccessLevelRemovedHandler
                RemoveHandler DAL.BestGroupAccessLevel.BestGroupAccessLevelAdded, AddressOf BestGroupAccessLevelAddedHandler
                Me.RefreshTimer.Dispose()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
#End Region
End Class
