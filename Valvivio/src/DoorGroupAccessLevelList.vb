' Keeps an observable list of one site's door group access levels in step with the database and
' with the package rows sent to panels. The constructor loads the site's levels, subscribes to the
' shared DAL added and removed events and to each item's PropertyChanged, and records the site's
' highest row version. It then starts a timer that refreshes the list periodically while keeping
' local edits. Edits set _wasModified and record the owning panel in _modifiedPanels. Save
' validates, writes rows and queues packages in one transaction, then AcceptChanges clears that
' state and Refresh reloads, while Dispose disposes the timer and detaches the DAL handlers.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Timers
Imports Valvivio.DAL

Public Class DoorGroupAccessLevelList
    Inherits HelperClasses.MTObservableCollection(Of DoorGroupAccessLevel)
    Implements IDisposable

    ''' <summary>
    ''' Set by any item PropertyChanged other than LastRefreshed; cleared by site-level accept,
    ''' either reject, or a refresh without keepChanges.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property
    ''' <summary>
    ''' Site whose ID scopes every DAL load, save, delete and row-version query here; its Panels and
    ''' Groups drive package and level creation.
    ''' </summary>
    Private _parent As Site

    Private _refreshTimer As Timer
#Region "Refresh Timer"
    ''' <summary>
    ''' The timer is created lazily on first access, and AutoRefresh is wired only here, so a timer
    ''' made any other way would never refresh.
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed,
                    AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
#End Region ' Refresh Timer

#Region "Other Private Members"
    Private _wasModified As Boolean = False
    ''' <summary>
    ''' Package rows created by Save or CreateGroupAccessLevels that still await an accept or reject
    ''' call.
    ''' </summary>
    Private _CommsDoorGroupAccessRows As New List(Of DataRow)
    ''' <summary>
    ''' Highest row version seen for the site, or -1 until the constructor reads it; Refresh
    ''' compares items against it and then replaces it.
    ''' </summary>
    Private _previousMaxRowVersion As Int64 = -1
    ''' <summary>
    ''' Distinct IDs of panels, taken as reader parents, whose levels were edited; Save(transaction)
    ''' creates packages only for these.
    ''' </summary>
    Private _modifiedPanels As New List(Of Guid)
    ''' <summary>
    ''' Set to the thread running the site-wide Refresh so PropertyWasChanged can tell changes
    ''' raised by the reload from edits made on other threads.
    ''' </summary>
    Private _refreshThread As Threading.Thread
    Private _editedDuringRefresh As Boolean = False
#End Region ' Other Private Members

#Region "Constructors"
    ''' <summary>
    ''' Kept private so a list can only be built for a site.
    ''' </summary>
    Private Sub New()
    End Sub

    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.DoorGroupAccessLevel.GetDoorGroupAccessLevels(site))

        ' set local to the one cached by the security model
        _parent = site

        ' These are shared events, so the handlers keep this list reachable until Dispose removes
        ' them.
        AddHandler DAL.DoorGroupAccessLevel.DoorGroupAccessLevelRemoved,
            AddressOf DoorGroupAccessLevelRemovedHandler
        AddHandler DAL.DoorGroupAccessLevel.DoorGroupAccessLevelAdded,
            AddressOf DoorGroupAccessLevelAddedHandler

        ' Only items loaded now are subscribed; later items subscribe in CreateGroupAccessLevels
        ' or DoorGroupAccessLevelAddedHandler.
        For Each item In MyBase.Items
            AddHandler item.PropertyChanged,
                AddressOf PropertyWasChanged
        Next

        ' Taken before the timer starts, so the first automatic refresh compares items against the
        ' state that was just loaded.
        _previousMaxRowVersion = DAL.DoorGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        RefreshTimer.Start()
    End Sub
#End Region ' Constructors

#Region "Methods"

#Region "Methods: Save"
    Public Sub Save()
        ' The current principal must be a ValvivioPrincipal.
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-GroupAccessLevels") Then
            Throw New Security.SecurityException(String.Format(GetResource("NoPermissionToEdit"), GetResource("GroupAccessLevels")))
        End If

        ' Every item is validated before the database is touched; any error aborts the save with
        ' the full list.
        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then Throw New ValvivioValidationException(validationErrors)

        ' PreSave runs on each item before the transaction opens.
        PreSave()

        Dim success As Boolean = False
        ' With no connection, nothing is written and success stays False, so no accept or refresh
        ' follows.
        If DatabaseState.CanConnect Then
            Try
                Using cn As DbConnection = Common.GetNewConnection()
                    cn.Open()
                    Using transaction As DbTransaction = cn.BeginTransaction
                        Try
                            Save(transaction)
                            transaction.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            transaction.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                                   Environment.NewLine,
                                                                   ex.ToString(),
                                                                   ex.StackTrace))
                            transaction.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ErrorManagement.LogError(ex.ToString())
                DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If

        If success Then
            ' Both steps clear _wasModified and _modifiedPanels; the accept must come first so the
            ' reload sees committed rows.
            AcceptChanges()

            Refresh(False)
        End If
    End Sub
    ''' <summary>
    ''' Runs inside the caller's transaction: it logs each item, saves all the site's rows in one
    ''' DAL call, then queues packages.
    ''' </summary>
    Friend Sub Save(ByVal transaction As DbTransaction)
        For Each _DoorGroupAccessLevel As DoorGroupAccessLevel In Items
            _DoorGroupAccessLevel.SystemLogging(transaction)
        Next
        DAL.DoorGroupAccessLevel.Save(_parent.ID, transaction)

        ' Packages are queued only after an edit since the last accept or refresh. They go only to
        ' enabled, non-Jalvaro panels whose readers reported a property change.
        If Not _wasModified Then Exit Sub
        For Each _Panel As Panel In _parent.Panels.Where(Function(panel) panel.PanelType <> Enums.PanelType.Jalvaro)
            If Not Equals(_Panel.Status, Enums.PanelStatus.Disabled) AndAlso _modifiedPanels.Contains(_Panel.ID) Then
                ' A Nothing row means Comms has no package for that panel. Otherwise the row is
                ' tracked for a later accept or reject and saved in this transaction.
                Dim row As DataRow = Comms.CreateGroupAccessLevelPackageRow(_Panel)
                If row IsNot Nothing Then
                    _CommsDoorGroupAccessRows.Add(row)

                    ServerPackage.Add(row)
                    ServerPackage.Save(row, transaction)
                End If
            End If
        Next
    End Sub
    Friend Sub PreSave()
        For Each dgal As DoorGroupAccessLevel In Items
            dgal.PreSave()
        Next
    End Sub
    ''' <summary>
    ''' Saves only levels whose ReaderID matches one of the panel's readers. It then sends every
    ''' tracked package row, including rows queued earlier by CreateGroupAccessLevels, and leaves
    ''' the list for AcceptChanges(panel) to clear.
    ''' </summary>
    Friend Sub Save(ByVal panel As ACU, ByVal transaction As DbTransaction)
        Dim doorGroupAccessLeves As IEnumerable(Of DoorGroupAccessLevel) =
            Items.Join(panel.Readers,
                       Function(dgal) dgal.ReaderID,
                       Function(reader) reader.ID,
                       Function(dgal, reader) dgal)
        For Each _DoorGroupAccessLevel As DoorGroupAccessLevel In doorGroupAccessLeves
            _DoorGroupAccessLevel.PreSave()
            _DoorGroupAccessLevel.Save(transaction)
        Next
        If Not Equals(panel.Status, Enums.PanelStatus.Disabled) Then
            Dim packageRow As DataRow = Comms.CreateGroupAccessLevelPackageRow(panel)
            If packageRow IsNot Nothing Then _CommsDoorGroupAccessRows.Add(packageRow)
        End If

        For Each row As DataRow In _CommsDoorGroupAccessRows
            ServerPackage.Add(row)
            ServerPackage.Save(row, transaction)
        Next
    End Sub
    Friend Shared Sub NewDGALSave(ByVal panel As ACU, ByVal transaction As DbTransaction)
        DAL.DoorGroupAccessLevel.NewDGALSave(panel, transaction)
    End Sub
#End Region ' Methods: Save

#Region "Methods: Refresh"
    ''' <summary>
    ''' Reloads the site's rows through Populate. A lost connection returns early, before items are
    ''' checked, the row version advances or notifications are raised.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        _refreshThread = Threading.Thread.CurrentThread
        _editedDuringRefresh = False
        ' Captures the flag because the reload can raise PropertyChanged on items, which sets
        ' _wasModified.
        Dim _wasModifed As Boolean = _wasModified
        Try
            DAL.DoorGroupAccessLevel.Populate(_parent, keepChanges, Nothing)
        Catch ex As ValvivioDatabaseConnectionLostException
            Exit Sub
        End Try
        For Each dgal As DoorGroupAccessLevel In Items
            dgal.CheckForChanges(_previousMaxRowVersion)
        Next
        _previousMaxRowVersion = DAL.DoorGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        ' Reset makes bound views re-read the whole collection instead of tracking individual
        ' changes.
        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))

        _refreshThread = Nothing
        ' With keepChanges, changes raised on the refreshing thread are dropped, but edits from
        ' other threads survive. Example: the flag is False, the timer-thread reload raises
        ' changes, and the flag stays False; if a UI edit lands meanwhile, the flag becomes True.
        If keepChanges Then
            _wasModified = _wasModifed OrElse _editedDuringRefresh
        Else
            _wasModified = False
            _modifiedPanels.Clear()
        End If
    End Sub
    ''' <summary>
    ''' This panel-scoped variant passes only the panel's readers to Populate and does not set
    ''' _refreshThread. With keepChanges, the flag returns to its value from before the call.
    ''' </summary>
    Public Sub Refresh(ByVal panel As ACU, Optional ByVal keepChanges As Boolean = False)
        Dim _wasModifed As Boolean = _wasModified
        Try
            DAL.DoorGroupAccessLevel.Populate(_parent, keepChanges, panel.Readers)
        Catch ex As ValvivioDatabaseConnectionLostException
            Exit Sub
        End Try
        For Each dgal As DoorGroupAccessLevel In Items
            dgal.CheckForChanges(_previousMaxRowVersion)
        Next
        _previousMaxRowVersion = DAL.DoorGroupAccessLevel.GetMaxRowVersionBySite(_parent.ID)

        OnCollectionChanged(New Specialized.NotifyCollectionChangedEventArgs(Specialized.NotifyCollectionChangedAction.Reset))
        OnPropertyChanged(New PropertyChangedEventArgs("Count"))

        If keepChanges Then
            _wasModified = _wasModifed
        Else
            _wasModified = False
            _modifiedPanels.Clear()
        End If
    End Sub
#End Region ' Methods: Refresh

#Region "Methods: Create / Accept / Reject"
    ''' <summary>
    ''' Adds one new level per reader and site group; for example, 2 readers and 3 groups add 6
    ''' items. A panel from another site throws before anything is added.
    ''' </summary>
    Friend Sub CreateGroupAccessLevels(ByVal panel As ACU)
        If Not panel.Parent Is _parent Then
            Throw New InvalidOperationException("Panel must be in the same site as this list")
        End If

        If Not panel.Readers Is Nothing Then
            For Each reader As Reader In panel.Readers
                If Not _parent.Groups Is Nothing Then
                    For Each group As Group In _parent.Groups
                        Me.Add(New DoorGroupAccessLevel(reader, group, _parent))
                    Next
                End If
            Next
        End If

        ' Removing and then adding leaves exactly one subscription per item, whether the item is
        ' new or was already wired.
        For Each item In MyBase.Items
            RemoveHandler item.PropertyChanged,
                    AddressOf PropertyWasChanged
            AddHandler item.PropertyChanged,
                    AddressOf PropertyWasChanged
        Next


        ' The package is only tracked here; Save(panel, transaction) sends it.
        Dim row As DataRow = Comms.CreateGroupAccessLevelPackageRow(panel)
        If row IsNot Nothing Then
            _CommsDoorGroupAccessRows.Add(row)
        End If
    End Sub

    ''' <summary>
    ''' Panel-level accept covers the panel's reader rows and all tracked packages, and leaves
    ''' _wasModified unchanged.
    ''' </summary>
    Friend Sub AcceptChanges(ByVal panel As ACU)
        DAL.DoorGroupAccessLevel.AcceptChanges(panel.Readers)
        For Each packageRow In _CommsDoorGroupAccessRows
            ServerPackage.AcceptChanges(packageRow)
        Next
        _modifiedPanels.Clear()
        _CommsDoorGroupAccessRows.Clear()
    End Sub
    ''' <summary>
    ''' Accepts specific rows, such as those returned by Delete(panel).
    ''' </summary>
    Friend Sub AcceptChanges(ByVal rows As List(Of DataRow))
        DAL.DoorGroupAccessLevel.AcceptChanges(rows.ToArray())
        For Each packageRow In _CommsDoorGroupAccessRows
            ServerPackage.AcceptChanges(packageRow)
        Next
        _modifiedPanels.Clear()
        _CommsDoorGroupAccessRows.Clear()
    End Sub
    ''' <summary>
    ''' Site-level accept used after a committed Save; it also finalises each item's system logging.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each _DoorGroupAccessLevel In Items
            _DoorGroupAccessLevel.SystemLoggingAccept()
        Next
        DAL.DoorGroupAccessLevel.AcceptChanges(_parent.ID)

        For Each packageRow In _CommsDoorGroupAccessRows
            ServerPackage.AcceptChanges(packageRow)
        Next

        _CommsDoorGroupAccessRows.Clear()
        _modifiedPanels.Clear()

        _wasModified = False
    End Sub

    ''' <summary>
    ''' Reverts every item, then every tracked package, then each item's logging state, and clears
    ''' all edit tracking.
    ''' </summary>
    Public Sub RejectChanges()
        For Each _DoorGroupAccessLevel In Items
            _DoorGroupAccessLevel.RejectChanges()
        Next
        For Each row In _CommsDoorGroupAccessRows
            ServerPackage.RejectChanges(row)
        Next

        _CommsDoorGroupAccessRows.Clear()
        For Each _DoorGroupAccessLevel In Items
            _DoorGroupAccessLevel.SystemLoggingReject()
        Next

        _modifiedPanels.Clear()
        _wasModified = False
    End Sub
    ''' <summary>
    ''' Only levels on the panel's readers revert, but every tracked package row is rejected and
    ''' cleared. Only this panel leaves _modifiedPanels, and the flag is restored to its value
    ''' before the call.
    ''' </summary>
    Public Sub RejectChanges(ByVal panel As ACU)
        Dim _wasModifed As Boolean = _wasModified
        Dim doorGroupAccessLeves As IEnumerable(Of DoorGroupAccessLevel) =
            Items.Join(panel.Readers,
                       Function(dgal) dgal.ReaderID,
                       Function(reader) reader.ID,
                       Function(dgal, reader) dgal)

        Dim commsDoorGroupAccessRows As New List(Of DataRow)
        For Each _DoorGroupAccessLevel In doorGroupAccessLeves.ToArray()
            _DoorGroupAccessLevel.RejectChanges()
        Next

        For Each row In _CommsDoorGroupAccessRows
            ServerPackage.RejectChanges(row)
        Next
        _CommsDoorGroupAccessRows.Clear()

        _modifiedPanels.Remove(panel.ID)
        _wasModified = _wasModifed
    End Sub
#End Region ' Methods: Create / Accept / Reject

#Region "Methods: Delete"
    ''' <summary>
    ''' Marks the panel's rows deleted in memory, deletes them in the database by panel ID, and then
    ''' accepts the collected rows.
    ''' </summary>
    Friend Sub Delete(ByVal panel As ACU, ByVal transaction As DbTransaction)
        Dim rows = Delete(panel)
        DAL.DoorGroupAccessLevel.DeleteByPanel(panel.ID, transaction)
        DAL.DoorGroupAccessLevel.AcceptChanges(rows.ToArray())
    End Sub
    ''' <summary>
    ''' Unsaved items are simply dropped from the collection, while stored ones are marked via their
    ''' own Delete, which adds their rows to the returned list. ToArray snapshots the lazy join
    ''' before the source list changes.
    ''' </summary>
    Protected Friend Function Delete(ByVal panel As ACU) As List(Of DataRow)
        Dim doorGroupAccessLeves As IEnumerable(Of DoorGroupAccessLevel) =
            Items.Join(panel.Readers,
                       Function(dgal) dgal.ReaderID,
                       Function(reader) reader.ID,
                       Function(dgal, reader) dgal)

        Dim tableRows As New List(Of DataRow)
        For Each dgal In doorGroupAccessLeves.ToArray()
            If dgal.IsNew Then
                MyBase.Items().Remove(dgal)
            Else
                dgal.Delete(tableRows)
            End If
        Next
        Return tableRows
    End Function

    ''' <summary>
    ''' Same as the panel version but for every item; ToList allows removal while iterating.
    ''' </summary>
    Friend Function Delete() As List(Of DataRow)
        Dim rows As New List(Of DataRow)
        For Each _DoorGroupAccessLevel In MyBase.Items.ToList
            If _DoorGroupAccessLevel.IsNew Then
                MyBase.Items().Remove(_DoorGroupAccessLevel)
            Else
                _DoorGroupAccessLevel.Delete(rows)
            End If
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Site-wide delete inside the caller's transaction, followed by accepting the marked rows.
    ''' </summary>
    Friend Sub Delete(ByVal transaction As DbTransaction)
        Dim tableRows As New List(Of DataRow)
        For Each _DoorGroupAccessLevel In Items.ToList
            If _DoorGroupAccessLevel.IsNew Then
                MyBase.Items().Remove(_DoorGroupAccessLevel)
            Else
                _DoorGroupAccessLevel.Delete(tableRows)
            End If
        Next
        DAL.DoorGroupAccessLevel.DeleteBySite(_parent.ID, transaction)
        DAL.DoorGroupAccessLevel.AcceptChanges(tableRows.ToArray)
    End Sub

#End Region ' Methods: Delete

#Region "Methods: Remove/AddItem Handlers"
    ''' <summary>
    ''' Adds a row only when it belongs to this site and no item already has the same Group_ID and
    ''' Reader_ID, so repeated notifications add nothing.
    ''' </summary>
    Private Sub DoorGroupAccessLevelAddedHandler(ByVal row As DataRow)

        If Equals(row("Site_ID"), _parent.ID) AndAlso
            Me.Items.ToList().FindIndex(Function(x) Equals(x.Group.ID, row("Group_ID")) AndAlso
                                                    Equals(x.Reader.ID, row("Reader_ID"))) < 0 Then
            Dim _DoorGroupAccessLevel As New DoorGroupAccessLevel(row, _parent)
            AddHandler _DoorGroupAccessLevel.PropertyChanged,
                AddressOf PropertyWasChanged

            Items.Add(_DoorGroupAccessLevel)
        End If
    End Sub
    Private Sub DoorGroupAccessLevelRemovedHandler(ByVal row As DataRow)
        ' Site_ID is read from the row's Original version. The item's own Equals decides the
        ' match, and only the first match is removed.
        If Equals(row("Site_ID", DataRowVersion.Original), _parent.ID) Then
            ' The loop bound is fixed when the loop starts, so if the list shrinks during the
            ' scan, Me(index) can throw; that exception is logged and the scan continues.
            For index As Integer = 0 To Items.Count - 1
                             Try
                                 If Me(index).Equals(row) Then
                                     Items.RemoveAt(index)
                                     Exit For
                                 End If
                             Catch ex As ArgumentOutOfRangeException
                                 ErrorManagement.LogError(String.Format("{1}{0}{2}{0}",
                                                                        Environment.NewLine,
                                                                        ex.ToString(),
                                                                        ex.StackTrace))
                             End Try
            Next
        End If
    End Sub
#End Region ' Methods: Remove/AddItem Handlers

#Region "Methods: Validate"
    ''' <summary>
    ''' Errors are appended to the caller's list, so any errors the list already held also make this
    ''' return False.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)
        For Each _DoorGroupAccessLevel In Items
            _DoorGroupAccessLevel.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function
#End Region ' Methods: Validate

#Region "Methods: HandleAlarm"
    Friend Sub ResetModifiedRowsThatWereDeleted(ByVal panel As ACU)
        DAL.DoorGroupAccessLevel.ResetModifiedRowsThatWereDeleted(panel.Readers)
    End Sub
#End Region ' Methods: HandleAlarm

#Region "Methods: Other Private"
    ''' <summary>
    ''' Runs on a timer thread and keeps local edits. The interval is re-read from settings after
    ''' each tick, so a changed setting applies to the following ticks.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub
    Private Sub PropertyWasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' LastRefreshed is excluded so refresh bookkeeping never counts as an edit.
        If Not e.PropertyName = "LastRefreshed" Then
            Dim _DoorGroupAccessLevel = TryCast(sender, DoorGroupAccessLevel)
            If Not _DoorGroupAccessLevel Is Nothing Then
                If Not _modifiedPanels.Contains(_DoorGroupAccessLevel.Reader.Parent.ID) Then
                    _modifiedPanels.Add(_DoorGroupAccessLevel.Reader.Parent.ID)
                End If
            End If
            If Not Threading.Thread.CurrentThread Is _refreshThread Then _editedDuringRefresh = True
            _wasModified = True
        End If
    End Sub
#End Region ' Methods: Other Private

#End Region ' Methods

#Region "IDispose"
    ''' <summary>
    ''' Makes a second Dispose call a no-op for the cleanup.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Disposing the timer ends automatic refreshes before the DAL handlers are
                ' detached.
                RefreshTimer.Dispose()
                RemoveHandler DAL.DoorGroupAccessLevel.DoorGroupAccessLevelRemoved,
                    AddressOf DoorGroupAccessLevelRemovedHandler
                RemoveHandler DAL.DoorGroupAccessLevel.DoorGroupAccessLevelAdded,
                    AddressOf DoorGroupAccessLevelAddedHandler

            End If
        End If
        Me.disposedValue = True
    End Sub

    ''' <summary>
    ''' Suppresses finalization because cleanup already ran through Dispose(True).
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
