Imports System.Timers
Imports System.Data.Common
Imports Valvivio.DAL

''' <summary>
''' Maintains a list of sites assigned to a user
''' </summary>
''' <remarks></remarks>
Public Class SiteList
    Inherits HelperClasses.MTObservableCollection(Of Site)
    Implements IDisposable

    Public Event SiteAssignmentsChanged(ByVal sender As Object)

    Private _refreshTimer As Timers.Timer

    Private ReadOnly Property RefreshTimer() As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                ' The timer is created on first access. System.Timers.Timer takes milliseconds and
                ' repeats by default, so AutoRefresh keeps firing on a thread-pool thread until
                ' the timer is disposed.
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    Private _parent As ValvivioPrincipal
    ''' <summary>
    ''' Maps each site added since the last accept to the pending join row that assigns it to the
    ''' parent. The row may be Nothing, so every use checks it first.
    ''' </summary>
    Private addedRows As New Dictionary(Of Site, DataRow)
    ''' <summary>
    ''' Maps each previously saved site removed since the last accept to its existing join row. Add
    ''' and Remove move a site out of the opposite dictionary rather than into this one, so a site
    ''' is never in both.
    ''' </summary>
    Private deletedRows As New Dictionary(Of Site, DataRow)

    ''' <summary>
    ''' Audit records from the last Save are kept until AcceptChanges, RejectChanges or Dispose
    ''' releases them. Save releases any earlier ones first, so repeating Save replaces them instead
    ''' of piling them up.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    ''' <summary>
    ''' True if this list was changed with sites added or removed.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property WasModified() As Boolean
        Get
            ' True while any add or remove is pending. AcceptChanges and RejectChanges clear both
            ' dictionaries, which resets this.
            Return addedRows.Count > 0 Or deletedRows.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' The parent of this list
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Parent() As ValvivioPrincipal
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' This constructor is never called by the code here. An instance built this way has no parent,
    ''' no loaded sites, no event subscriptions and no running timer.
    ''' </summary>
    Private Sub New()
        '
        ' This should not be called
        ' This constructor exists only to satisfy framework
        ' stupidity.  If you call this NOTHING will work.
        '
    End Sub

    Protected Friend Sub New(ByVal principal As ValvivioPrincipal)
        '
        ' This constructor is protected and only
        ' accessible by members of this assembly.  This is
        ' necessary because the generic collection requires a 
        ' parameterless constructor to function, which is 
        ' incompatable with forcing the actual business objects 
        ' to be created nowhere but the business layer.
        '
        MyBase.New(JoinValvivioPrincipalSites.GetSites(principal.ID))
        _parent = principal
        ' These are shared events, so the subscription keeps this list reachable until Dispose
        ' removes it. Until then the list receives every assignment change for every user.
        AddHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf Me.SiteAddedToUserHandler
        AddHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf Me.SiteRemovedFromUserHandler
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Only a Master can create a site. The new site is not put in the list here; it appears only
    ''' when NewSiteWasAccepted fires. Until then its join row waits in addedRows so that
    ''' NewSiteSavingHandler can save it.
    ''' </summary>
    Public Function Create() As Site
        '
        ' Permissions check
        '
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse
            System.Threading.Thread.CurrentPrincipal.IsInRole("Master") = False Then
            Throw New System.Security.SecurityException
        End If
        '
        ' Permissions check OK
        '
        Dim newSite As New Site
        AddHandler newSite.NewSiteSaving, AddressOf Me.NewSiteSavingHandler
        AddHandler newSite.NewSiteWasAccepted, AddressOf Me.NewSiteWasAcceptedHandler
        AddHandler newSite.NewSiteWasRejected, AddressOf Me.NewSiteWasRejectedHandler

        addedRows.Add(newSite, JoinValvivioPrincipalSites.Create(_parent.ID, newSite.ID))
        RaiseEvent SiteAssignmentsChanged(Me)
        Return newSite
    End Function

    Public Shadows Sub Add(ByVal item As Site)
        '
        ' Permissions check
        '
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        ' Allow Administrators and Masters to alter this data
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator") = False AndAlso
            System.Threading.Thread.CurrentPrincipal.IsInRole("Master") = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        ' Allow editing of sites by Administrators and Masters
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") Then

            'Allow a new user to be added without site restrictions
            If Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _parent.IsNew) Then

                ' Only allow add of a new site to a new user
                If deletedRows.Count <> 0 OrElse addedRows.Count <> 0 OrElse item.IsNew = False Then
                    Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If

            End If

        End If
        '
        ' Permissions check Passed
        '
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a site")
        End If
        If Me.Contains(item) Then
            Throw New ArgumentException("This site already exists")
        End If
        ' Adding back a site removed in this session rejects the pending delete and reuses the
        ' original join row, so removing and re-adding nets to no change.
        If deletedRows.ContainsKey(item) Then
            If Not deletedRows.Item(item) Is Nothing Then
                deletedRows.Item(item).RejectChanges()
            End If
            deletedRows.Remove(item)
        Else
            addedRows.Add(item, JoinValvivioPrincipalSites.Create(_parent.ID, item.ID))
        End If
        ' The event is raised before the item is in the collection, so handlers still see the old
        ' contents.
        RaiseEvent SiteAssignmentsChanged(Me)
        MyBase.Add(item)
    End Sub

    Public Shadows Function Remove(ByVal item As Site) As Boolean
        '
        ' Permissions check
        '
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        ' Allow Administrators and Masters to alter this data
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator") = False AndAlso
            System.Threading.Thread.CurrentPrincipal.IsInRole("Master") = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        ' Allow editing of sites by Administrators and Masters
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") Then

            'Allow a new user to be added without site restrictions
            If Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _parent.IsNew) Then

                ' Only allow deletion of an added site on a new user
                If deletedRows.Count <> 0 OrElse addedRows.Count <> 1 OrElse item.IsNew = False Then
                    Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
                End If

            End If

        End If
        '
        ' Permissions check Passed
        '
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a site")
        End If
        If Not Me.Contains(item) Then
            Throw New ArgumentException("This site is not in the list")
        End If
        ' A site added in this session is simply dropped. Only a previously saved site is queued
        ' for deletion, together with its existing join row.
        If addedRows.ContainsKey(item) Then
            If Not addedRows.Item(item) Is Nothing Then
                addedRows.Item(item).RejectChanges()
            End If
            addedRows.Remove(item)
        Else
            deletedRows.Add(item, JoinValvivioPrincipalSites.Find(_parent.ID, item.ID))
        End If
        If Not Me.Contains(item) Then
            Return False
        Else
            RaiseEvent SiteAssignmentsChanged(Me)
            Return MyBase.Remove(item)
        End If
    End Function

    Friend Sub Save(transaction As DbTransaction)
        '
        ' Permissions check
        '
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If
        ' Allow Administrators and Masters to alter this data
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator") = False AndAlso
            System.Threading.Thread.CurrentPrincipal.IsInRole("Master") = False Then
            Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))
        End If

        ' Allow editing of sites by Administrators and Masters
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users") Then

            'Allow a new user to be added without site restrictions
            If Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Add-Users") AndAlso _parent.IsNew) Then

                ' Only allow add of a new site to a new user
                If deletedRows.Count <> 0 OrElse addedRows.Count <> 0 Then

                    ' A restricted caller can save only when nothing is pending, or when exactly
                    ' one new site has been added and nothing has been removed.
                    If addedRows.Count <> 1 OrElse Not addedRows.Keys(0).IsNew Then
                        Throw New System.Security.SecurityException(Utils.DataValidationResourceManager.GetString("NoFeaturePermission"))

                    End If

                End If

            End If

        End If
        '
        ' Permissions check Passed
        '

        If Not _addedSystemTransaction Is Nothing Then
            _addedSystemTransaction.Dispose()
            _addedSystemTransaction = Nothing
        End If

        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If

        ' Provide an audit record for added rows (sites added)
        If addedRows.Count > 0 Then
            Dim logBuilder As New Text.StringBuilder
            logBuilder.AppendLine(String.Format("User ({0}) added to site(s):", _parent))
            For Each addedSite As Site In addedRows.Keys
                logBuilder.AppendLine(String.Format("{0}{1}", vbTab, addedSite.Name))
            Next

            ' The join rows and the audit record are written in the caller's transaction, so
            ' rolling that transaction back undoes both.
            JoinValvivioPrincipalSites.Save(addedRows.Values.ToArray(), transaction)

            Dim changedSites As New List(Of Object)
            changedSites.Add(_parent)
            changedSites.AddRange(addedRows.Keys.ToArray)

            _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, changedSites, Nothing, Nothing, logBuilder.ToString, String.Empty)
            _addedSystemTransaction.Save(transaction)

        End If

        ' Provide an audit record for deleted rows (sites removed)
        If deletedRows.Count > 0 Then
            Dim logBuilder As New Text.StringBuilder
            logBuilder.AppendLine(String.Format("User ({0}) removed from site(s):", _parent))

            For Each site_siterow As KeyValuePair(Of Site, DataRow) In deletedRows
                Dim siterow = site_siterow.Value
                logBuilder.AppendLine(String.Format("{0}{1}", vbTab, site_siterow.Key.Name))
                ' Rows are marked deleted only here, just before saving. Until Save runs,
                ' RejectChanges can restore them untouched.
                siterow.Delete()
            Next

            JoinValvivioPrincipalSites.Save(deletedRows.Values.ToArray(), transaction)

            Dim changedSites As New List(Of Object)
            changedSites.Add(_parent)
            changedSites.AddRange(deletedRows.Keys.ToArray)

            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, changedSites, Nothing, Nothing, logBuilder.ToString, String.Empty)
            _deletedSystemTransaction.Save(transaction)

        End If

    End Sub

    ''' <summary>
    ''' Deletes all sites added or removed from the list.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Overloads Sub Delete()
        ' Copied to an array because items are removed from the collection inside the loop.
        Dim sites As Site() = MyBase.Items.ToArray()
        For Each currentSite In sites
            If addedRows.ContainsKey(currentSite) Then
                addedRows.Remove(currentSite)
            Else
                ' Saved sites are queued for deletion; sites added in this session are just
                ' forgotten.
                deletedRows.Add(currentSite, JoinValvivioPrincipalSites.Find(_parent.ID, currentSite.ID))
            End If
            MyBase.Remove(currentSite)
        Next
    End Sub

    ''' <summary>
    ''' Deletes the site, and then removes it from the list.
    ''' </summary>
    ''' <remarks></remarks>
    Public Overloads Function Delete(site As Site) As Boolean

        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal = False OrElse
            System.Threading.Thread.CurrentPrincipal.IsInRole("Master") = False Then
            Throw New System.Security.SecurityException()
        End If

        Dim success As Boolean = False

        ' To prevent the database from throwing a constraint violation exception, check that
        ' that the site is not the last one on the list.
        If MyBase.Items.Count > 1 Then
            Dim join As DataRow = JoinValvivioPrincipalSites.Find(_parent.ID, site.ID)
            Try
                ' The join row is marked deleted first, so if any later step throws, RejectChanges
                ' in the handler restores it. The exception is rethrown with the original as its
                ' inner exception.
                join.Delete()
                site.Delete()
                MyBase.Remove(site)
                join.AcceptChanges()

                ' Remove from preferred sites lists
                _parent.Preferences.PreferredSites.Remove(site)
                ' Remove from the users site list
                _parent.Sites.Remove(site)
                success = True

            Catch ex As Exception
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                join.RejectChanges()
                Throw New Exception(ex.Message, ex)
            End Try
        Else
            Throw New ArgumentException(Utils.GetResource("UserMustHave1Site"))
        End If

        Return success

    End Function

    ''' <summary>
    ''' Call this only after the transaction used by Save has committed. Added rows that are already
    ''' Unchanged are skipped.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each pair As KeyValuePair(Of Site, DataRow) In deletedRows
            JoinValvivioPrincipalSites.AcceptChanges(pair.Value)
        Next
        For Each pair As KeyValuePair(Of Site, DataRow) In addedRows
            If pair.Value IsNot Nothing AndAlso pair.Value.RowState <> DataRowState.Unchanged Then
                JoinValvivioPrincipalSites.AcceptChanges(pair.Value)
            End If
        Next
        addedRows.Clear()
        deletedRows.Clear()

        If Not _addedSystemTransaction Is Nothing Then
            _addedSystemTransaction.Dispose()
            _addedSystemTransaction = Nothing
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

    Public Overloads Sub Refresh(ByVal preserveChanges As Boolean)

        JoinValvivioPrincipalSites.Populate(_parent.ID, preserveChanges)

    End Sub

    Public Sub RejectChanges()
        ' The dictionaries are only read inside these loops and cleared afterwards, so changing
        ' the collection here is allowed. Restored sites are added at the end, so the original
        ' order is not kept.
        For Each addedSite As Site In addedRows.Keys
            If Not addedRows.Item(addedSite) Is Nothing Then
                addedRows.Item(addedSite).RejectChanges()
            End If
            MyBase.Remove(addedSite)
        Next
        addedRows.Clear()
        For Each deletedSite As Site In deletedRows.Keys
            If Not deletedRows.Item(deletedSite) Is Nothing Then
                deletedRows.Item(deletedSite).RejectChanges()
            End If
            MyBase.Add(deletedSite)
        Next
        deletedRows.Clear()

        If Not _addedSystemTransaction Is Nothing Then
            _addedSystemTransaction.Dispose()
            _addedSystemTransaction = Nothing
        End If
        If Not _deletedSystemTransaction Is Nothing Then
            _deletedSystemTransaction.Dispose()
            _deletedSystemTransaction = Nothing
        End If
    End Sub

#Region " Client side handlers "

    ''' <summary>
    ''' This runs on a timer thread. Passing True keeps pending local adds and removals. The
    ''' interval is read again after each refresh, so a changed setting applies from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' When a site is added to this list by another instance.
    ''' </summary>
    ''' <param name="joinRow"></param>
    ''' <param name="siteRow"></param>
    ''' <remarks></remarks>
    Private Sub SiteAddedToUserHandler(joinRow As DataRow, siteRow As DataRow)

        ' The event fires for every user, so only rows for this parent are handled.
        If Object.Equals(_parent.ID, joinRow("ValvivioPrincipal_ID")) Then

            ' Is the site already on the list?
            Dim existingSite As Site = (From s As Site In Me Where s.Equals(joinRow("Site_ID"))).FirstOrDefault
            If existingSite Is Nothing Then
                ' Not on the list, so fetch the site
                existingSite = (From s As Site In DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites Where s.ID.Equals(joinRow("Site_ID"))).FirstOrDefault
                If existingSite Is Nothing Then
                    ' Not found, create a new site from the data row
                    existingSite = New Site(siteRow)
                End If
                ' Add it to the list
                MyBase.Add(existingSite)
            Else
                ' Otherwise telling us it has been added, we should make sure it's in the list.
                ' No need to add it, it's already there.  However, if it was changed, we need to
                ' roll back that change.
                If addedRows.ContainsKey(existingSite) Then
                    If Not addedRows.Item(existingSite) Is Nothing Then
                        addedRows.Item(existingSite).RejectChanges()
                    End If
                    addedRows.Remove(existingSite)
                End If

            End If

        Else
            'Inconsequential add, since we don't keep other users sites
        End If

    End Sub

    ''' <summary>
    ''' When a site is removed from this list by another instance.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <remarks></remarks>
    Private Sub SiteRemovedFromUserHandler(ByVal row As DataRow)
        ' Deleted and modified rows are read through their original values, because the current
        ' version of a deleted row cannot be read.
        Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted Or _
                                 row.RowState = DataRowState.Modified, _
                                 DataRowVersion.Original, DataRowVersion.Default)

        If Object.Equals(_parent.ID, row("ValvivioPrincipal_ID", version)) Then
            ' The search runs from the end so that the index found can be passed straight to
            ' RemoveAt.
            Dim searchFromIndex As Integer = Me.Count - 1
            While searchFromIndex <> -1
                If Me(searchFromIndex).ID.Equals(row("Site_ID", version)) Then
                    Exit While
                Else
                    searchFromIndex -= 1
                End If
            End While
            If searchFromIndex = -1 Then
                ' Not found, but it may have already been removed by the user

                ' In the event the site was removed and restored in the deleted list,
                ' restore it
                Dim deletedSite As Site = (From s As Site In deletedRows.Keys Where Object.Equals(s.ID, row("Site_ID", version))).FirstOrDefault
                If Not deletedSite Is Nothing Then
                    deletedRows(deletedSite).RejectChanges()
                    deletedRows.Remove(deletedSite)
                End If
            Else
                Dim removedSite As Site = Me(searchFromIndex)
                removedSite.WasDeleted = True
                If addedRows.ContainsKey(removedSite) Then
                    If Not addedRows.Item(removedSite) Is Nothing Then
                        addedRows.Item(removedSite).RejectChanges()
                    End If
                    addedRows.Remove(removedSite)
                End If
                MyBase.RemoveAt(searchFromIndex)

            End If
        Else
            'Inconsequential removal, since we don't keep other users sites
        End If

    End Sub

#End Region

#Region " Site changes "

    ''' <summary>
    ''' The site raises this inside its own save transaction, so the site and its assignment commit
    ''' together. The dictionary indexer throws if the site is no longer in addedRows.
    ''' </summary>
    Private Sub NewSiteSavingHandler(ByVal sender As Site, transaction As DbTransaction)
        Dim row As DataRow = addedRows.Item(sender)
        If Not row Is Nothing Then
            JoinValvivioPrincipalSites.Save(row, transaction)
        End If
    End Sub

    Private Sub NewSiteWasAcceptedHandler(ByVal sender As Site)
        ' Handlers are removed first, so a site is accepted only once even if the event is raised
        ' again.
        RemoveHandler sender.NewSiteSaving, AddressOf Me.NewSiteSavingHandler
        RemoveHandler sender.NewSiteWasAccepted, AddressOf Me.NewSiteWasAcceptedHandler
        RemoveHandler sender.NewSiteWasRejected, AddressOf Me.NewSiteWasRejectedHandler

        Dim row As DataRow = addedRows.Item(sender)
        If Not row Is Nothing Then
            JoinValvivioPrincipalSites.AcceptChanges(row)
            If addedRows.ContainsKey(sender) Then
                If Not addedRows.Item(sender) Is Nothing Then
                    addedRows.Item(sender).AcceptChanges()
                End If
                addedRows.Remove(sender)
            End If
        Else
            addedRows.Remove(sender)
        End If

        ' The accepted site is also made available to the current principal before it joins this
        ' list.
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso
            (Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Contains(sender)) Then
            TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Add(sender)
        End If

        MyBase.Add(sender)
    End Sub

    Private Sub NewSiteWasRejectedHandler(ByVal sender As Site)
        RemoveHandler sender.NewSiteSaving, AddressOf Me.NewSiteSavingHandler
        RemoveHandler sender.NewSiteWasAccepted, AddressOf Me.NewSiteWasAcceptedHandler
        RemoveHandler sender.NewSiteWasRejected, AddressOf Me.NewSiteWasRejectedHandler
        Dim row As DataRow = addedRows.Item(sender)
        If Not row Is Nothing Then
            ' A detached row is not passed to the table-level reject. Below, the row is removed
            ' from its table if it is in it; otherwise its pending edit is cancelled.
            If Not row.RowState = Data.DataRowState.Detached Then
                JoinValvivioPrincipalSites.RejectChanges(row)
            End If
            If addedRows.ContainsKey(sender) Then
                Dim temp As DataRow = addedRows.Item(sender)
                If Not temp Is Nothing Then
                    If temp.Table.Rows.IndexOf(temp) = -1 Then
                        temp.CancelEdit()
                    Else
                        temp.Table.Rows.Remove(temp)
                    End If
                End If
                addedRows.Remove(sender)
            End If
        End If
        If MyBase.Contains(sender) Then
            MyBase.Remove(sender)
        End If
    End Sub

#End Region

#Region " IDisposable Support "

    ' To detect redundant calls
    Private disposedValue As Boolean

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Pending rows are rejected and the dictionaries set to Nothing, so any add, remove or
        ' save after Dispose fails. Only sites that were queued for deletion are disposed here.
        If Not Me.disposedValue Then
            If disposing Then
                RemoveHandler JoinValvivioPrincipalSites.SiteAddedToUser, AddressOf Me.SiteAddedToUserHandler
                RemoveHandler JoinValvivioPrincipalSites.SiteRemovedFromUser, AddressOf Me.SiteRemovedFromUserHandler

                ' Detaching the handler stops the timer from holding a reference to this list.
                RemoveHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
                RefreshTimer.Dispose()
            End If

            If MyBase.Items IsNot Nothing Then
                MyBase.Items.Clear()
            End If

            If addedRows IsNot Nothing Then
                For Each addedSite As Site In addedRows.Keys
                    If Not addedRows.Item(addedSite) Is Nothing Then
                        addedRows.Item(addedSite).RejectChanges()
                    End If
                Next
                addedRows.Clear()
                addedRows = Nothing
            End If

            If deletedRows IsNot Nothing Then
                For Each deletedSite As Site In deletedRows.Keys
                    If Not deletedRows.Item(deletedSite) Is Nothing Then
                        deletedRows.Item(deletedSite).RejectChanges()
                    End If
                    deletedSite.Dispose()
                Next
                deletedRows.Clear()
                deletedRows = Nothing
            End If

            If Not _addedSystemTransaction Is Nothing Then
                _addedSystemTransaction.Dispose()
                _addedSystemTransaction = Nothing
            End If
            If Not _deletedSystemTransaction Is Nothing Then
                _deletedSystemTransaction.Dispose()
                _deletedSystemTransaction = Nothing
            End If

            _parent = Nothing

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean) above.
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

End Class
