' Keeps an observable list of ValvivioPrincipal objects in one of two modes, chosen by which
' Initialize overload the constructor runs. In principal mode (_principal set) the list follows
' the principal table: it subscribes to the shared DAL events, reloads on a timer and offers
' Create and Delete. In site mode (_site set) Add and Remove do not write at once; they record
' pending join rows in _addedPrincipals and _removedPrincipals. Save writes those rows and history
' records inside the caller's DbTransaction, and AcceptChanges or RejectChanges must follow to
' settle the pending state. Most members check the roles of Thread.CurrentPrincipal, which must be
' a ValvivioPrincipal.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.IO
Imports System.Security
Imports System.Security.Permissions
Imports System.Text
Imports System.Threading
Imports System.Timers
Imports System.Xml.Serialization

Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.Extensions
Imports Valvivio.HelperClasses

Public Class ValvivioPrincipalList
    Inherits MTObservableCollection(Of ValvivioPrincipal)
    Implements IDisposable

#Region "Properties And Members"

    ''' <summary>
    ''' Set only by the principal-mode constructors; Create, Delete, Refresh and Dispose use it to
    ''' tell which mode the list is in.
    ''' </summary>
    Private _principal As ValvivioPrincipal
    ''' <summary>
    ''' Set only by Initialize(Site); a non-Nothing value is what makes Add, Remove, Save and the
    ''' join-table handlers do their site work.
    ''' </summary>
    Private _site As Site

    ''' <summary>
    ''' Pending site assignments, keyed by principal, each holding the new join row built by
    ''' JoinValvivioPrincipalSites.Create; Save writes them and AcceptChanges or RejectChanges
    ''' empties the dictionary.
    ''' </summary>
    Private _addedPrincipals As Dictionary(Of ValvivioPrincipal, DataRow)
    ''' <summary>
    ''' Pending removals, each holding the existing join row returned by
    ''' JoinValvivioPrincipalSites.Find; Save deletes these rows.
    ''' </summary>
    Private _removedPrincipals As Dictionary(Of ValvivioPrincipal, DataRow)
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' History records made by the latest Save, kept so they can be disposed by the next Save,
    ''' AcceptChanges or RejectChanges.
    ''' </summary>
    Private addedSystemTransactions As List(Of SystemTransaction)
    Private removedSystemTransactions As List(Of SystemTransaction)
    ''' <summary>
    ''' Builds the timer on first read, using ApplicationSettings.RefreshTime as its interval in
    ''' milliseconds, and wires TimedRefresh to it; only Initialize(ValvivioPrincipal) reads it, so
    ''' a site-mode list never gets a timer.
    ''' </summary>
    Protected ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf TimedRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Principal-mode setup. The handlers are attached to events declared on the DAL type rather
    ''' than on an instance, so they hold this list until Dispose detaches them.
    ''' </summary>
    Private Sub Initialize(ByVal parent As ValvivioPrincipal)
        _principal = parent
        AddHandler DAL.ValvivioPrincipal.NewPrincipalFound, AddressOf NewPrincipalFoundHandler
        AddHandler DAL.ValvivioPrincipal.PrincipalDeletedFromDatabase, AddressOf PrincipalDeletedFromDatabaseHandler
        ' From here on Elapsed fires again at every interval on a thread-pool thread and calls
        ' Refresh(True).
        RefreshTimer.Enabled = True

        ' The thread principal is added through Items, so the Add overload and its checks are
        ' skipped. The cast throws if the thread principal is not a ValvivioPrincipal.
        Me.Items.Add(CType(Thread.CurrentPrincipal, ValvivioPrincipal))
    End Sub

    ''' <summary>
    ''' Runs neither Initialize overload, so both owners stay Nothing and the pending dictionaries
    ''' are never created; Remove, Save and Create then throw, and Add only appends.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Principal-mode list seeded from collection; Initialize then appends the thread principal as
    ''' well.
    ''' </summary>
    Protected Friend Sub New(ByVal collection As IEnumerable(Of ValvivioPrincipal), ByVal parent As ValvivioPrincipal)
        MyBase.New(collection)

        Initialize(parent)
    End Sub

    Protected Friend Sub New(ByVal list As List(Of ValvivioPrincipal), ByVal parent As ValvivioPrincipal)
        MyBase.New(list)

        Initialize(parent)
    End Sub

    ''' <summary>
    ''' In site mode, re-adding a principal that has a pending removal cancels that removal by
    ''' rolling back its join row, so no new row is created; otherwise a new join row is queued. In
    ''' principal mode only the first checks apply before the item is appended.
    ''' </summary>
    Overloads Sub Add(ByVal item As ValvivioPrincipal)
        ' Every mutating member requires the thread principal to be a ValvivioPrincipal,
        ' because it is cast to read the ID and roles.
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException
        If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a principal")
        If Contains(item) Then Throw New ArgumentException("This principal already exists")
        If Equals(item.ID, CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then
            Throw New InvalidOperationException("You cannot modify the current principal's site assignments.")
        End If

        ' Edit-Users may always change membership; without it, Edit-SiteInformation is enough only
        ' while the site has not been saved yet (IsNew).
        If _site IsNot Nothing Then
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
                If Not Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") _
                OrElse Not _site.IsNew() Then
                    Throw New SecurityException()
                End If
            End If

            If _removedPrincipals.ContainsKey(item) Then
                If _removedPrincipals(item) IsNot Nothing _
                AndAlso _removedPrincipals(item).RowState <> DataRowState.Detached Then _
                    _removedPrincipals(item).RejectChanges()
                _removedPrincipals.Remove(item)
            Else
                ' The ContainsKey test stops a second join row being queued for a principal that
                ' is already pending.
                If Not _addedPrincipals.ContainsKey(item) Then _
                    _addedPrincipals.Add(item, JoinValvivioPrincipalSites.Create(item.ID, _site.ID))
            End If
        End If

        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Returns False in principal mode, because the Get ends without a Return and yields the
    ''' Boolean default; in site mode it is True as soon as any addition or removal is pending.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            If _site Is Nothing Then
            Else
                If _addedPrincipals.Count > 0 Or _
                _removedPrincipals.Count > 0 Then Return True
            End If

        End Get
    End Property

    ''' <summary>
    ''' Site-mode setup. For a new site every starting member counts as a pending addition, so the
    ''' first Save writes a join row for each; a site loaded from storage starts with no pending
    ''' changes.
    ''' </summary>
    Private Sub Initialize(ByVal parent As Site)
        If parent Is Nothing Then Throw New ArgumentException("You must provide a site")
        _site = parent

        _addedPrincipals = New Dictionary(Of ValvivioPrincipal, DataRow)
        _removedPrincipals = New Dictionary(Of ValvivioPrincipal, DataRow)

        If _site.IsNew Then
            For Each principal As ValvivioPrincipal In Me.Items
                _addedPrincipals.Add(principal, JoinValvivioPrincipalSites.Create(principal.ID, _site.ID))
            Next
        End If

        ' Join-table events are shared, so these handlers see changes made through any list and
        ' keep this one in step with them.
        AddHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
        AddHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler
        addedSystemTransactions = New List(Of SystemTransaction)
        removedSystemTransactions = New List(Of SystemTransaction)
    End Sub

    ''' <summary>
    ''' Site-mode list seeded from the site's current members.
    ''' </summary>
    Protected Friend Sub New(ByVal collection As IEnumerable(Of ValvivioPrincipal), ByVal parent As Site)
        MyBase.New(collection)

        Initialize(parent)
    End Sub

    ''' <summary>
    ''' Mirrors Add. A principal still pending addition is simply dropped: its new row is rolled
    ''' back and its own site-assignment changes are rejected. Otherwise the stored join row is
    ''' queued for deletion. If Find returns Nothing, nothing is queued, but the principal still
    ''' leaves the list.
    ''' </summary>
    Overloads Sub Remove(ByVal item As ValvivioPrincipal)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException
        If _site Is Nothing Then Throw New InvalidOperationException("You cannot remove principals from this list of principals: the owner is not a site. Please use the delete method to delete the principal")
        If Not Thread.CurrentPrincipal.IsInRole("Edit-Users") Then
            If Not Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") _
            OrElse Not _site.IsNew() Then
                Throw New SecurityException()
            End If
        End If
        If Equals(item.ID, CType(Thread.CurrentPrincipal, ValvivioPrincipal).ID) Then
            Throw New InvalidOperationException("You cannot modify the current principal's site assignments.")
        End If

        If _site IsNot Nothing Then
            If item Is Nothing Then Throw New ArgumentNullException(Nothing, "Please provide a principal")
            If Not Contains(item) Then Throw New InvalidOperationException("This principal does not exist in the list")

            ' Cancelling a pending add leaves nothing to delete in storage, which is why that
            ' branch queues no removal.
            If _addedPrincipals.ContainsKey(item) Then
                If _addedPrincipals(item) IsNot Nothing _
                AndAlso _addedPrincipals(item).RowState <> DataRowState.Detached Then _
                    _addedPrincipals(item).RejectChanges()
                _addedPrincipals.Remove(item)
                item.RejectSiteAssignmentsChanges()
            Else
                If Not _removedPrincipals.ContainsKey(item) _
                AndAlso JoinValvivioPrincipalSites.Find(item.ID, _site.ID) IsNot Nothing Then
                    _removedPrincipals.Add(item, JoinValvivioPrincipalSites.Find(item.ID, _site.ID))
                End If
            End If
        End If

        MyBase.Remove(item)
    End Sub
#End Region

#Region "Functions"

    ''' <summary>
    ''' Writes pending changes using the caller's transaction without committing it and without
    ''' clearing the pending dictionaries, so AcceptChanges after commit or RejectChanges after
    ''' rollback must follow. Each add or removal written also saves one history record in the same
    ''' transaction.
    ''' </summary>
    Protected Friend Sub Save(ByVal transaction As DbTransaction)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException
        If _site Is Nothing Then Throw New InvalidOperationException("You cannot save this list of principals: the owner is not a site")
        If Not Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso Not _site.IsNew() Then Throw New SecurityException

        ' History records left by an earlier Save that was neither accepted nor rejected are
        ' disposed first, so the lists only ever hold the records of this call.
        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If
        If _addedPrincipals.Count > 0 Then
            Dim changeMessages As New StringBuilder
            ' Example: given name "G", surname "S" and site "Main" give "User (G S) added to site
            ' Main ".
            Dim baseMessage As String = "User ({0} {1}) added to site {2} "
            ' The keys are copied with ToList because entries are removed inside the loop, and
            ' changing a Dictionary while enumerating its Keys throws InvalidOperationException.
            For Each principal As ValvivioPrincipal In _addedPrincipals.Keys.ToList
                Dim row As DataRow = _addedPrincipals(principal)
                ' Only rows that are neither Modified nor Detached are saved as new
                ' assignments. The others are dropped from the pending set, and Modified rows
                ' are rolled back.
                If row IsNot Nothing AndAlso row.RowState <> DataRowState.Modified _
                AndAlso row.RowState <> DataRowState.Detached Then
                    ' Cleared on each pass so every history record carries only its own line.
                    changeMessages.Clear()
                    JoinValvivioPrincipalSites.Save(_addedPrincipals(principal), transaction)
                    changeMessages.Append( _
                        String.Format(baseMessage, _
                            principal.GivenName, _
                            principal.Surname, _
                            _site.Name))
                    ' The record is of type Updated and is linked to both the principal and the
                    ' site.
                    Dim systemTransaction As SystemTransaction = PropertyHistory.CreateSystemTransaction( _
                        SystemTransactionType.Updated, _
                        New List(Of Object) From {principal, _site}, _
                        Nothing, _
                        _site, _
                        changeMessages.ToString, _
                        String.Empty)
                    systemTransaction.Save(transaction)
                    addedSystemTransactions.Add(systemTransaction)
                Else
                    If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then row.RejectChanges()
                    _addedPrincipals.Remove(principal)
                End If
            Next
        End If

        If _removedPrincipals.Count > 0 Then
            ' Collects only the principals whose rows are actually deleted, for the single
            ' last-update call after the loop.
            Dim principalIDs As New List(Of Guid)
            Dim changeMessages As New StringBuilder
            Dim baseMessage As String = "User ({0} {1}) removed from site {2} "
            ' Entries with no row or a Detached row are dropped from the pending set without any
            ' write.
            For Each principal As ValvivioPrincipal In _removedPrincipals.Keys.ToList
                Dim row As DataRow = _removedPrincipals(principal)
                If row IsNot Nothing AndAlso row.RowState <> DataRowState.Detached Then
                    changeMessages.Clear()
                    ' Marks the stored row Deleted so the following
                    ' JoinValvivioPrincipalSites.Save writes the deletion.
                    row.Delete()
                    JoinValvivioPrincipalSites.Save(row, transaction)
                    principalIDs.Add(principal.ID)
                    changeMessages.Append( _
                        String.Format(baseMessage, _
                            principal.GivenName, _
                            principal.Surname, _
                            _site.Name))
                    Dim systemTransaction As SystemTransaction = PropertyHistory.CreateSystemTransaction( _
                        SystemTransactionType.Updated, _
                        New List(Of Object) From {principal, _site}, _
                        Nothing, _
                        _site, _
                        changeMessages.ToString, _
                        String.Empty)
                    systemTransaction.Save(transaction)
                    removedSystemTransactions.Add(systemTransaction)
                Else
                    _removedPrincipals.Remove(principal)
                End If
            Next

            ' Runs once for the whole batch, even when every entry was dropped and the list of IDs
            ' is empty.
            JoinValvivioPrincipalSites.UpdatePrincipalLastUpdateInfo(principalIDs, transaction)
        End If
    End Sub

    ''' <summary>
    ''' Settles the in-memory state after the Save transaction has been committed. Each added row is
    ''' accepted and then taken out of its DataTable.
    ''' </summary>
    Protected Friend Sub AcceptChanges()
        If _site Is Nothing Then Throw New InvalidOperationException("You cannot accept changes to this list of principals: the owner is a site")

        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If
        For Each principal As ValvivioPrincipal In _addedPrincipals.Keys
            Dim row As DataRow = _addedPrincipals(principal)
            row.AcceptChanges()
            row.Table.Rows.Remove(row)
        Next

        ' A removed row is rolled back and the principal's enrolled sites reloaded when they are
        ' already loaded; otherwise accepting the Deleted row removes it from its table, which is
        ' standard DataRow behaviour.
        For Each principal As ValvivioPrincipal In _removedPrincipals.Keys.ToList
            Dim row As DataRow = _removedPrincipals(principal)
            If principal.EnrolledSitesAreLoaded Then
                row.RejectChanges()
                principal.EnrolledSites.Refresh(False)
            Else
                row.AcceptChanges()
            End If
        Next

        _addedPrincipals.Clear()
        _removedPrincipals.Clear()
    End Sub

    ''' <summary>
    ''' Undoes pending work in memory only. Rows are rolled back, principals pending addition leave
    ''' the list and principals pending removal return to it. Going through Items skips the
    ''' overloaded Add and Remove with their role checks. Both dictionaries end up empty.
    ''' </summary>
    Protected Friend Sub RejectChanges()
        If _site Is Nothing Then Throw New InvalidOperationException("You cannot reject changes to this list of principals: the owner is a site")

        For Each principal As ValvivioPrincipal In _addedPrincipals.Keys
            If _addedPrincipals(principal) IsNot Nothing AndAlso _addedPrincipals(principal).RowState <> DataRowState.Detached Then _addedPrincipals(principal).RejectChanges()

            If Me.Contains(principal) Then Items.Remove(principal)
        Next
        For Each principal As ValvivioPrincipal In _removedPrincipals.Keys
            If _removedPrincipals(principal) IsNot Nothing AndAlso _removedPrincipals(principal).RowState <> DataRowState.Detached Then _removedPrincipals(principal).RejectChanges()
            If Not Me.Contains(principal) Then Items.Add(principal)
        Next

        _addedPrincipals.Clear()
        _removedPrincipals.Clear()

        ' History records from a Save whose transaction is being abandoned are disposed here.
        If addedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In addedSystemTransactions
                t.Dispose()
            Next
            addedSystemTransactions.Clear()
        End If
        If removedSystemTransactions.Count > 0 Then
            For Each t As SystemTransaction In removedSystemTransactions
                t.Dispose()
            Next
            removedSystemTransactions.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Runs for every join row added anywhere and acts only when the row's Site_ID equals this
    ''' site's ID; Equals on the two Object values compares the boxed Guids by value. Any pending
    ''' change for that principal is discarded and the principal is appended through the base class,
    ''' skipping the overload's role checks.
    ''' </summary>
    Private Sub SiteAddedToUserHandler(ByVal joinRow As DataRow, ByVal siteRow As DataRow)
        If _site IsNot Nothing Then
            If Equals(_site.ID, joinRow("Site_ID")) Then
                Dim principalID As Object = joinRow("ValvivioPrincipal_ID")
                Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

                If principal IsNot Nothing Then
                    ' The principal is looked up in the thread principal's Principals list, so the
                    ' dictionary lookups below use the instance held there; if there is none, or
                    ' the thread principal is not a ValvivioPrincipal, nothing happens.
                    Dim p As ValvivioPrincipal = principal.Principals.FirstOrDefault(
                         Function(ByVal p2 As ValvivioPrincipal) As Boolean
                             Return Equals(p2.ID, principalID)
                         End Function)
                    If p IsNot Nothing Then
                        If _addedPrincipals.ContainsKey(p) Then
                            If _addedPrincipals(p) IsNot Nothing AndAlso _addedPrincipals(p).RowState <> DataRowState.Detached Then _addedPrincipals(p).RejectChanges()
                            _addedPrincipals.Remove(p)
                        End If
                        If _removedPrincipals.ContainsKey(p) Then
                            If _removedPrincipals(p) IsNot Nothing AndAlso _removedPrincipals(p).RowState <> DataRowState.Detached Then _removedPrincipals(p).RejectChanges()
                            _removedPrincipals.Remove(p)
                        End If
                        If Not MyBase.Contains(p) Then MyBase.Add(p)
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Counterpart of SiteAddedToUserHandler. It drops any pending change for the principal and
    ''' takes the principal out of the list when the removed row belongs to this site.
    ''' </summary>
    Private Sub SiteRemovedFromUserHandler(ByVal row As DataRow)
        If _site IsNot Nothing Then
            ' Current values of a Deleted row cannot be read, so Original is used for Deleted and
            ' Modified rows, and Default for others. Example: a row deleted in memory is read
            ' through its Original version.
            Dim val As DataRowVersion = If(row.RowState = DataRowState.Deleted Or row.RowState = DataRowState.Modified, DataRowVersion.Original, DataRowVersion.Default)
            If Equals(_site.ID, row("Site_ID", val)) Then
                Dim principalID As Object = row("ValvivioPrincipal_ID", val)
                Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

                If principal IsNot Nothing Then
                    Dim p As ValvivioPrincipal = principal.Principals.FirstOrDefault(
                         Function(ByVal p2 As ValvivioPrincipal) As Boolean
                             Return Equals(p2.ID, principalID)
                         End Function)
                    If p IsNot Nothing Then
                        If _addedPrincipals.ContainsKey(p) Then
                            If _addedPrincipals(p) IsNot Nothing AndAlso _addedPrincipals(p).RowState <> DataRowState.Detached Then _addedPrincipals(p).RejectChanges()
                            _addedPrincipals.Remove(p)
                        End If
                        If _removedPrincipals.ContainsKey(p) Then
                            If _removedPrincipals(p) IsNot Nothing AndAlso _removedPrincipals(p).RowState <> DataRowState.Detached Then _removedPrincipals(p).RejectChanges()
                            _removedPrincipals.Remove(p)
                        End If
                        If MyBase.Contains(p) Then MyBase.Remove(p)
                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Principal mode only. Because AndAlso binds tighter than OrElse, the caller needs Add-Users
    ''' plus Master or Administrator. Example: Administrator with Add-Users passes, while Master
    ''' without Add-Users throws.
    ''' </summary>
    Public Function Create() As ValvivioPrincipal
        If _principal Is Nothing Then Throw New InvalidOperationException("You cannot create a principal using a site's principal list")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse _
        Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))

        Dim p As ValvivioPrincipal = ValvivioPrincipal.Create
        ' The new principal keeps these handlers until it is accepted or rejected; on rejection it
        ' is removed from the list and disposed.
        AddHandler p.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        AddHandler p.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
        MyBase.Add(p)

        Return p
    End Function

    ''' <summary>
    ''' Same checks as Create(), but the list receives a clone of p, not p itself; the function has
    ''' no As clause, so its declared return type is Object.
    ''' </summary>
    Public Function Create(ByVal p As ValvivioPrincipal)
        If _principal Is Nothing Then Throw New InvalidOperationException("You cannot create a principal using a site's principal list")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse _
        Not Thread.CurrentPrincipal.IsInRole("Add-Users") Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))

        Dim newPrincipal As ValvivioPrincipal = p.Clone
        AddHandler newPrincipal.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        AddHandler newPrincipal.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
        MyBase.Add(newPrincipal)
        Return newPrincipal
    End Function

    ''' <summary>
    ''' Same role rule as Create, with Delete-Users in place of Add-Users. Calls Delete on the
    ''' principal before removing it, and returns whether the base Remove found the item.
    ''' </summary>
    Public Function Delete(ByVal item As ValvivioPrincipal) As Boolean
        If _principal Is Nothing Then Throw New InvalidOperationException("You cannot delete a principal using a site's principal list")
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        If Not Thread.CurrentPrincipal.IsInRole("Master") AndAlso Not Thread.CurrentPrincipal.IsInRole("Administrator") OrElse _
        Not Thread.CurrentPrincipal.IsInRole("Delete-Users") Then Throw New SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        item.Delete()
        Return MyBase.Remove(item)
    End Function

#End Region


#Region "Event Handlers"

    ''' <summary>
    ''' An accepted principal stays in the list; only the one-shot handlers are detached.
    ''' </summary>
    Private Sub NewItemWasAcceptedHandler(ByVal sender As ValvivioPrincipal)
        RemoveHandler sender.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        RemoveHandler sender.NewItemWasRejected, AddressOf NewItemWasRejectedHandler
    End Sub

    ''' <summary>
    ''' A rejected new principal was never stored, so it is detached, removed from the list and
    ''' disposed.
    ''' </summary>
    Private Sub NewItemWasRejectedHandler(ByVal sender As ValvivioPrincipal)
        RemoveHandler sender.NewItemWasAccepted, AddressOf NewItemWasAcceptedHandler
        RemoveHandler sender.NewItemWasRejected, AddressOf NewItemWasRejectedHandler

        MyBase.Remove(sender)

        sender.Dispose()
    End Sub
#End Region

#Region "Methods"
    ''' <summary>
    ''' Timer callback; passing True keeps unsaved edits during the periodic reload.
    ''' </summary>
    Private Sub TimedRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Refresh(True)
    End Sub

    ''' <summary>
    ''' In principal mode it reads the highest row version, reloads the principal data for the
    ''' owner's ID and lets each item compare itself against that version. In site mode it reloads
    ''' the site's membership from storage and reconciles the list with it, keeping pending
    ''' additions and settling pending removals that storage already reflects.
    ''' </summary>
    Public Sub Refresh(ByVal preserveChanges As Boolean)
        If Not TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then Throw New SecurityException
        If _principal IsNot Nothing Then
            Dim maxRowVersion As Long = DAL.ValvivioPrincipal.GetMaxRowVersion
            DAL.ValvivioPrincipal.Populate(_principal.ID, preserveChanges)

            For Each principal As ValvivioPrincipal In Me.Items
                principal.CheckForChanges(maxRowVersion)
            Next

        ElseIf _site IsNot Nothing Then

            ' With preserveChanges False, pending edits are discarded first, so the reconciliation
            ' below starts from the saved state.
            If Not preserveChanges Then RejectChanges()

            Dim p As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
            ' The thread principal's Principals list is refreshed first because new members are
            ' taken from it further down.
            p.Principals.Refresh(preserveChanges)

            JoinValvivioPrincipalSites.PopulateSiteUsers(_site.ID, preserveChanges)
            Dim userIDs As List(Of Guid) = JoinValvivioPrincipalSites.GetUserIDsInSite(_site.ID)

            If userIDs IsNot Nothing Then
                ' Works on a snapshot, since MyBase.Remove changes Items; members missing from
                ' storage go, unless they are pending additions.
                For Each principal As ValvivioPrincipal In Me.Items.ToList
                    If Not userIDs.Contains(principal.ID) AndAlso _
                    Not _addedPrincipals.ContainsKey(principal) Then _
                        MyBase.Remove(principal)
                Next

                ' A pending removal whose user is already gone from storage is deleted and
                ' accepted in memory, and leaves the pending set, so Save will not write it again.
                For Each principal As ValvivioPrincipal In _removedPrincipals.Keys.ToList
                    If Not userIDs.Contains(principal.ID) AndAlso _
                    _removedPrincipals.ContainsKey(principal) Then
                        If _removedPrincipals(principal) IsNot Nothing AndAlso _removedPrincipals(principal).RowState <> DataRowState.Detached Then _removedPrincipals(principal).Delete()
                        _removedPrincipals(principal).AcceptChanges()
                        _removedPrincipals.Remove(principal)
                    End If
                Next

                For Each userID As Guid In userIDs
                    ' Copied into a local so each lambda captures that iteration's value.
                    Dim currentUserID As Guid = userID

                    Dim principal As ValvivioPrincipal = Me.Items.FirstOrDefault( _
                        Function(ByVal user As ValvivioPrincipal) _
                            As Boolean
                            Return Equals(user.ID, currentUserID)
                        End Function)

                    ' Only IDs found in the thread principal's Principals list can be added;
                    ' others are skipped.
                    If principal Is Nothing Then
                        principal = p.Principals.FirstOrDefault( _
                        Function(ByVal user As ValvivioPrincipal) _
                            As Boolean
                            Return Equals(user.ID, currentUserID)
                        End Function)
                        If principal IsNot Nothing Then MyBase.Add(principal)
                    End If
                Next
            End If
        End If
    End Sub
#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' The event is shared, so every principal-mode list appends its own new ValvivioPrincipal
    ''' built from the row.
    ''' </summary>
    Private Sub NewPrincipalFoundHandler(ByVal row As DataRow)
        MyBase.Add(New ValvivioPrincipal(row))
    End Sub

    ''' <summary>
    ''' The principal leaves the list before DeletedFromDatabase is called on it.
    ''' </summary>
    Private Sub PrincipalDeletedFromDatabaseHandler(ByVal id As Guid)
        Dim principal As ValvivioPrincipal = Me.FirstOrDefault( _
            Function(ByVal x As ValvivioPrincipal) _
                As Boolean
                Return Equals(x.ID, id)
            End Function)

        If principal IsNot Nothing Then
            MyBase.Remove(principal)
            principal.DeletedFromDatabase()
        End If
    End Sub

#End Region
#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' A second call does nothing, and disposedValue is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                ' Principal mode: detach the shared DAL events and stop the timer before disposing
                ' the items, so no handler or timed refresh works on a list being torn down.
                If _principal IsNot Nothing Then
                    ' Remove all the handlers
                    RemoveHandler DAL.ValvivioPrincipal.NewPrincipalFound, AddressOf NewPrincipalFoundHandler
                    RemoveHandler DAL.ValvivioPrincipal.PrincipalDeletedFromDatabase, AddressOf PrincipalDeletedFromDatabaseHandler

                    If _refreshTimer IsNot Nothing Then
                        ' Close stops further Elapsed events before the handler is detached and
                        ' the timer disposed.
                        _refreshTimer.Close()
                        RemoveHandler _refreshTimer.Elapsed, AddressOf TimedRefresh
                        _refreshTimer.Dispose()
                    End If

                    ' Dispose all the principals except the one passed in the constructor

                    For Each principal As ValvivioPrincipal In Items
                        If _principal IsNot Nothing AndAlso _
                        Not principal.Equals(_principal) Then _
                            principal.Dispose()

                    Next
                End If

                ' Site mode: detach the join-table events and roll back every pending row, so the
                ' shared DataTables keep no unsaved additions or deletions from this list.
                If _site IsNot Nothing Then
                    RemoveHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf SiteAddedToUserHandler
                    RemoveHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf SiteRemovedFromUserHandler

                    If _addedPrincipals IsNot Nothing Then
                        For Each principal As ValvivioPrincipal In _addedPrincipals.Keys

                            If _addedPrincipals(principal) IsNot Nothing AndAlso _addedPrincipals(principal).RowState <> DataRowState.Detached Then _addedPrincipals(principal).RejectChanges()
                        Next

                        _addedPrincipals.Clear()
                        _addedPrincipals = Nothing
                    End If

                    If _removedPrincipals IsNot Nothing Then
                        For Each principal As ValvivioPrincipal In _removedPrincipals.Keys

                            If _removedPrincipals(principal) IsNot Nothing AndAlso _removedPrincipals(principal).RowState <> DataRowState.Detached Then _removedPrincipals(principal).RejectChanges()
                        Next

                        _removedPrincipals.Clear()
                        _removedPrincipals = Nothing
                    End If
                End If

                ' Empties the list directly through Items, so the overloaded Remove and its role
                ' checks are skipped.
                Items.Clear()

                _principal = Nothing
                _site = Nothing
            End If

        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Follows the standard dispose pattern: managed cleanup runs once, then finalization is
        ' suppressed.
        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

End Class
