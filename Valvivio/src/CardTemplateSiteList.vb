' Keeps the observable set of sites assigned to one card template and tracks unsaved assignment
' changes as join-table DataRows, keyed by site, in addedRows and deletedRows. Add and Remove
' change the visible items and those row maps together, and cancel a pending opposite change
' rather than recording a second one. Save validates, then writes the deleted rows, the added rows
' and the history system transactions inside one database transaction; only after commit does it
' call AcceptChanges and Refresh. A timer and DAL events keep the list in step with changes made
' elsewhere, and a timed refresh reapplies pending local edits on top of the reloaded data.
Imports System.Data.Common

Public Class CardTemplateSiteList : Inherits HelperClasses.MTObservableCollection(Of Site)

    ''' <summary>
    ''' Sites assigned since the last save, each mapped to the new join row to insert; emptied by
    ''' AcceptChanges and RejectChanges.
    ''' </summary>
    Private addedRows As New Dictionary(Of Site, DataRow)
    ''' <summary>
    ''' Sites unassigned since the last save, each mapped to its join row already marked deleted;
    ''' Add and Remove undo an entry in the opposite map instead of adding to both.
    ''' </summary>
    Private deletedRows As New Dictionary(Of Site, DataRow)

    Private _parent As CardTemplate = Nothing
    Private _maxRowVersion As Long
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' History entries written by Save(transaction), then accepted or rejected and cleared after
    ''' the outcome is known.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' Built lazily in Save(transaction) and reset to Nothing by AcceptChanges and RejectChanges.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    Public ReadOnly Property WasModified As Boolean
        Get
            Dim returnValue As Boolean = False
            ' True while any assignment or unassignment is waiting to be saved.
            If returnValue = False Then returnValue = addedRows.Count > 0 Or deletedRows.Count > 0

            Return returnValue
        End Get
    End Property

    Public ReadOnly Property Parent As CardTemplate
        Get
            Return _parent
        End Get
    End Property

    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get

            If _refreshTimer Is Nothing Then
                ' The interval is read from ApplicationSettings.RefreshTime when the timer is
                ' created and again after each tick; a Timers.Timer raises Elapsed on a
                ' thread-pool thread, so AutoRefresh runs off the calling thread.
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If

            Return _refreshTimer
        End Get
    End Property

    Private Sub New()
    End Sub

    Protected Friend Sub New(ByVal parent As CardTemplate)
        ' Initial items come from the DAL for this template; the two DAL events keep the list
        ' current afterwards.
        MyBase.New(DAL.JoinSiteCardTemplates.GetCardTemplateSites(parent))
        _parent = parent
        AddHandler DAL.JoinSiteCardTemplates.SiteCardTemplateRemoved, AddressOf SiteCardTemplateRemoved
        AddHandler DAL.JoinSiteCardTemplates.SiteCardTemplateAdded, AddressOf SiteCardTemplateAdded
        ' Starts ticking as soon as the list exists; nothing in this class stops or disposes the
        ' timer.
        RefreshTimer.Start()
    End Sub

    Public Sub Save()

        ' The caller must be a ValvivioPrincipal in the Edit-CardTemplates role. This is
        ' checked before validation, so an unauthorised caller gets SecurityException even
        ' when the data is invalid.
        If Not TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-CardTemplates") Then
            Throw New System.Security.SecurityException
        End If

        Dim errors As New List(Of ValvivioValidationError)

        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)

        ' Stays False unless Commit succeeded, so AcceptChanges and Refresh below run only after a
        ' committed save.
        Dim complete As Boolean = False

        ' When the database is marked unreachable nothing is written, pending changes stay in the
        ' maps and the method returns without error.
        If DAL.DatabaseState.CanConnect Then
            Try
                Using conn As DbConnection = DAL.Common.GetNewConnection
                    conn.Open()
                    Using Tran As DbTransaction = conn.BeginTransaction

                        Try
                            'Save the changes
                            Save(Tran)

                            Tran.Commit()

                            complete = True

                        Catch cex As DBConcurrencyException
                            Tran.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch sqlex As SqlClient.SqlException
                            Debug.Print(sqlex.ToString)
                            Tran.Rollback()

                            Select Case sqlex.Number
                                Case 2627, 2601, 547    'Primary key/duplicate index/foreign key violation (Record was locked and cannot be modified or deleted)
                                    Throw New ValvivioConcurrencyException
                                Case Else
                                    ErrorManagement.LogError(sqlex.ToString)
                                    Throw New Exception(GetResource("ErrorEncounteredSaving"), sqlex)
                            End Select
                        Catch ex As Exception
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            Tran.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try

                    End Using
                End Using
            Catch sqlex As SqlClient.SqlException
                ' Reached mainly when the connection or transaction cannot be opened: the error is
                ' logged, the database is marked unreachable and Save returns quietly, keeping the
                ' pending changes.
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, sqlex.ToString, sqlex.StackTrace))
                DAL.DatabaseState.CanConnect = False
                Return
            End Try
        End If

        If complete Then
            ' Accepting first clears the maps, so the following Refresh reloads this template's
            ' rows without reapplying anything.
            AcceptChanges()
            Refresh()
        End If


    End Sub

    ''' <summary>
    ''' Writes pending changes inside the caller's transaction but neither commits nor accepts them;
    ''' the caller must commit and then call AcceptChanges, as Save() does. The permission and
    ''' validation checks are repeated so friend code can call this directly.
    ''' </summary>
    Friend Sub Save(transaction As DbTransaction)

        If Not TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-CardTemplates") Then
            Throw New System.Security.SecurityException
        End If

        Dim errors As New List(Of ValvivioValidationError)

        If Not Validate(errors) Then Throw New ValvivioValidationException(errors)

        ' An added-history entry left from an earlier uncommitted attempt is rolled back and the
        ' list emptied before it is rebuilt below.
        If _addedSystemTransaction IsNot Nothing Then _addedSystemTransaction.RejectChanges()
        _systemTransactions.Clear()

        Dim changesList As New List(Of Site)

        If deletedRows.Count > 0 Then
            'Create transaction entry before we break the relationship
            Dim strBuilder As New Text.StringBuilder
            ' For two unassigned sites the text is this header line followed by each site's
            ' ToString on its own line.
            strBuilder.Append(String.Format("Card Template ({0}) was unassigned site(s):{1}", _parent, Environment.NewLine))

            For Each row In deletedRows
                changesList.Add(row.Key)
                strBuilder.AppendLine(row.Key.ToString)
                ' Each row is deleted through the DAL here, and the whole set is then saved in one
                ' batch inside the transaction.
                DAL.JoinSiteCardTemplates.Delete(row.Value)
            Next

            If _deletedSystemTransaction Is Nothing Then 'Create one if needed
                Dim newList As New List(Of Object)
                newList.Add(_parent)
                newList.AddRange(changesList)

                ' The object list starts with the template, followed by every affected site.
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Unassigned, newList, Nothing, Nothing, strBuilder.ToString, "")
            End If

            changesList.Clear()

            DAL.JoinSiteCardTemplates.Save(deletedRows.Values.ToArray, transaction)

        End If

        If addedRows.Count > 0 Then
            Dim strBuilder As New Text.StringBuilder
            strBuilder.Append(String.Format("Card Template ({0}) was assigned site(s):{1}", _parent, Environment.NewLine))

            For Each row In addedRows
                changesList.Add(row.Key)
                strBuilder.AppendLine(row.Key.ToString)

                DAL.JoinSiteCardTemplates.Add(row.Value)

            Next

            If _addedSystemTransaction Is Nothing Then 'Create one if needed
                Dim newList As New List(Of Object)
                newList.Add(_parent)
                newList.AddRange(changesList)

                _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Assigned, newList, Nothing, Nothing, strBuilder.ToString, "")
            End If

            changesList.Clear()

            DAL.JoinSiteCardTemplates.Save(addedRows.Values.ToArray, transaction)

            ' Only the added entry goes into the list; the deleted entry is saved separately
            ' below, in the same transaction.
            _systemTransactions.Add(_addedSystemTransaction)

        End If

        If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
        _systemTransactions.Save(transaction)

    End Sub

    ''' <summary>
    ''' Called after a commit: deleted rows are accepted, then added rows are accepted and their add
    ''' events raised, then the history entries are accepted and dropped.
    ''' </summary>
    Friend Sub AcceptChanges()

        If deletedRows IsNot Nothing Then

            If deletedRows.Count > 0 Then
                DAL.JoinSiteCardTemplates.AcceptChanges(deletedRows.Values.ToArray)
            End If

            deletedRows.Clear()

        End If

        If addedRows IsNot Nothing Then

            If addedRows.Count > 0 Then
                DAL.JoinSiteCardTemplates.AcceptChanges(addedRows.Values.ToArray)
                'Raise event for rows that were added before they're cleared out 
                DAL.JoinSiteCardTemplates.RaiseEventsForRowsAdded(addedRows.Values.ToArray)
            End If

            addedRows.Clear()

        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing

    End Sub

    ''' <summary>
    ''' Reloads this template's join rows. With keepChanges the pending edits captured first are
    ''' reapplied: a locally added site missing from Items after the reload gets a new row and is
    ''' put back, and a locally removed site that reappears has its row found, deleted and recorded
    ''' again.
    ''' </summary>
    Public Sub Refresh(Optional keepChanges As Boolean = False)

        If DAL.DatabaseState.CanConnect AndAlso Not _parent Is Nothing Then

            ' Snapshots taken before Populate, so the loops below work from the pre-refresh set of
            ' pending keys.
            Dim addChanges As List(Of Site) = addedRows.Keys.ToList
            Dim deleteChanges As List(Of Site) = deletedRows.Keys.ToList

            DAL.JoinSiteCardTemplates.Populate(Nothing, _parent.ID, keepChanges)

            If keepChanges Then
                For Each ch In addChanges
                    If Not Items.Contains(ch) Then addedRows.Add(ch, DAL.JoinSiteCardTemplates.Create(ch.ID, _parent.ID))

                    If Not Items.Contains(ch) Then Items.Add(ch)

                Next

                For Each ch In deleteChanges

                    If Items.Contains(ch) Then
                        Dim row As DataRow = DAL.JoinSiteCardTemplates.Find(ch.ID, _parent.ID)
                        If row IsNot Nothing Then
                            row.Delete()
                            deletedRows.Add(ch, row)
                        End If
                    End If

                    ' The site leaves Items even when no row was found for it.
                    Items.Remove(ch)

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' The optional list lets callers collect errors. The result is False whenever the list holds
    ''' any error, including errors it held before the call.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean

        If validationErrors Is Nothing Then validationErrors = New List(Of ValvivioValidationError)

        For Each s In Items
            s.Validate(validationErrors)
        Next

        Return validationErrors.Count = 0

    End Function

    ''' <summary>
    ''' Undoes every pending edit: added rows are rejected and their sites taken out of Items,
    ''' deleted rows are restored and their sites put back (only when there is a parent), history
    ''' entries are rejected, and then both maps are emptied.
    ''' </summary>
    Public Sub RejectChanges()

        For Each ent In addedRows.Keys
            addedRows.Item(ent).RejectChanges()
            ' Goes through the base collection, so the shadowed Remove does not record a new
            ' deletion.
            MyBase.Remove(ent)
        Next

        If _parent IsNot Nothing Then
            For Each ent In deletedRows.Keys
                deletedRows.Item(ent).RejectChanges()
                MyBase.Add(ent)
            Next
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()
        End If

        _addedSystemTransaction = Nothing

        addedRows.Clear()
        deletedRows.Clear()

    End Sub

    ''' <summary>
    ''' Shadows rather than overrides, so the permission check and change tracking apply only to
    ''' calls made through a CardTemplateSiteList reference.
    ''' </summary>
    Public Shadows Sub Add(item As Site)
        If Not TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-CardTemplates") Then
            Throw New System.Security.SecurityException
        End If
        If Not Items.Contains(item) Then

            If _parent IsNot Nothing Then
                ' Re-adding a site removed since the last save restores its deleted row instead of
                ' creating a second one.
                If deletedRows.ContainsKey(item) Then
                    deletedRows(item).RejectChanges()
                    deletedRows.Remove(item)
                Else
                    Dim row As DataRow = DAL.JoinSiteCardTemplates.Find(item.ID, _parent.ID)
                    ' Reuses an existing join row when one is found, otherwise creates a new one.
                    If row Is Nothing Then row = DAL.JoinSiteCardTemplates.Create(item.ID, _parent.ID)
                    addedRows.Add(item, row)
                End If
            End If

            MyBase.Add(item)

        End If
    End Sub

    Public Shadows Function Remove(item As Site) As Boolean
        If Not TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-CardTemplates") Then
            Throw New System.Security.SecurityException
        End If
        ' A site that is not listed is neither tracked nor removed.
        If Not Items.Contains(item) Then Return False

        If _parent IsNot Nothing Then
            ' Removing a site added since the last save only drops its pending insert.
            If addedRows.ContainsKey(item) Then
                addedRows(item).RejectChanges()
                addedRows.Remove(item)
            Else
                If Not deletedRows.ContainsKey(item) Then
                    Dim row As DataRow = DAL.JoinSiteCardTemplates.Find(item.ID, _parent.ID)

                    ' With no stored row nothing is tracked, but the site is still removed from
                    ' Items below.
                    If row IsNot Nothing Then
                        row.Delete()
                        deletedRows.Add(item, row)
                    End If

                End If

            End If
        End If

        Return MyBase.Remove(item)
    End Function

    ''' <summary>
    ''' Marks the join row of every listed site for deletion and records it in deletedRows for a
    ''' later Save(transaction); Items itself is left unchanged.
    ''' </summary>
    Friend Sub Delete()

        If _parent IsNot Nothing Then

            For Each ent As Site In Items

                Dim row As DataRow = DAL.JoinSiteCardTemplates.Find(ent.ID, _parent.ID)
                DAL.JoinSiteCardTemplates.Delete(row)
                deletedRows.Add(ent, row)

            Next
        End If
    End Sub

    Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)

        Refresh(True)
        ' Re-reading the setting means a changed RefreshTime takes effect from the next tick.
        RefreshTimer.Interval = ApplicationSettings.RefreshTime

    End Sub

#Region " Event Handlers "

    ''' <summary>
    ''' Applies a removal made elsewhere for this template: a listed site loses any pending insert
    ''' and leaves the list, and a site pending deletion is simply dropped from deletedRows because
    ''' the row is already gone.
    ''' </summary>
    Private Sub SiteCardTemplateRemoved(siteID As Guid, cardTemplateID As Guid)
        If _parent IsNot Nothing AndAlso Equals(_parent.ID, cardTemplateID) Then
            Dim site As Site = Items.FirstOrDefault(Function(x) Equals(x.ID, siteID))
            If site IsNot Nothing Then
                If addedRows.ContainsKey(site) Then
                    addedRows(site).RejectChanges()
                    addedRows.Remove(site)
                End If
                MyBase.Remove(site)
            Else
                site = deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, siteID))
                If site IsNot Nothing Then
                    If deletedRows.ContainsKey(site) Then deletedRows.Remove(site)
                End If
            End If
        End If
    End Sub

    Private Sub SiteCardTemplateAdded(siteID As Guid, cardFormatID As Guid)
        ' The site is looked up in the current principal's EnrolledSites, so a site the user is
        ' not enrolled in is never added to the list.
        If TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso _parent IsNot Nothing AndAlso Equals(cardFormatID, _parent.ID) Then
            Dim principal As ValvivioPrincipal = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

            Dim site As Site = principal.EnrolledSites.FirstOrDefault(Function(x) Equals(x.ID, siteID))
            If site IsNot Nothing Then
                If Not Items.Contains(site) Then
                    MyBase.Add(site)
                Else
                    ' The assignment already exists in the store, so a matching pending insert is
                    ' rejected.
                    If addedRows.ContainsKey(site) Then
                        addedRows(site).RejectChanges()
                        addedRows.Remove(site)
                    End If
                End If
            End If
        End If
    End Sub

#End Region
End Class
