' Keeps a change-tracked list of Group objects for one owner, which may be an AntiPassback,
' CredentialSettingsBySite, DualCustody, Present3, Site, EPlexDoor or Door. Each constructor loads
' the owner's current groups from the matching Join* data class and subscribes to that class's
' shared added/removed events, so changes made elsewhere flow into this list. Local edits made
' through Add, RemoveItem and ClearItems are recorded in addedItems and deletedItems, which map
' each group to its pending DataRow. The public Save writes them inside one database transaction,
' then calls AcceptChanges and Refresh; RejectChanges undoes them instead. Almost every method
' branches on the owner's exact runtime type, and Dispose must be called to detach the shared
' event handlers and stop the Site refresh timer.
Imports System.ComponentModel.DataAnnotations
Imports System.Threading.Tasks
Imports Valvivio.DAL

''' <summary>
''' The shadowed Add and the overridden RemoveItem/ClearItems do the change tracking; internal code
''' calls MyBase.Add and MyBase.RemoveItem to change the contents without recording a pending edit.
''' </summary>
Public Class GroupList
    Inherits HelperClasses.MTObservableCollection(Of Group)
    Implements IDisposable

    ''' <summary>
    ''' Owner of the list, typed As Object, so calls such as _parent.ID and _parent.MaxGroups are
    ''' late bound and fail at run time if the owner has no such member. The Select Case
    ''' _parent.GetType blocks compare exact types, so an instance of a derived class matches none
    ''' of the owner cases.
    ''' </summary>
    Private _parent As Object
    ''' <summary>
    ''' Groups added since the last AcceptChanges, each mapped to the join row created for it; for
    ''' most owner types, Save also puts a row for every current item in here before writing.
    ''' </summary>
    Private addedItems As New Dictionary(Of Group, DataRow)
    ''' <summary>
    ''' Groups removed since the last AcceptChanges, each mapped to its existing join row as
    ''' returned by a Find call; that value can be Nothing when no row was found, which is why
    ''' several loops check for it.
    ''' </summary>
    Private deletedItems As New Dictionary(Of Group, DataRow)
    ''' <summary>
    ''' Created on first access, using ApplicationSettings.RefreshTime as the interval and
    ''' AutoRefresh as the Elapsed handler; only the Site constructor touches it, so other owners
    ''' never get a timer. Elapsed fires on a thread-pool thread, so AutoRefresh runs alongside the
    ''' UI thread.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property
    Private _refreshTimer As Timers.Timer
    ''' <summary>
    ''' Assignment type passed to the DualCustody and Present3 constructors; it stays -1 for every
    ''' other owner and is used to filter event notifications and database rows by type.
    ''' </summary>
    Private _type As Integer = -1
    ''' <summary>
    ''' Rows gathered by CredModifiedDeleted for a credential-site owner; Save writes them, and
    ''' AcceptChanges clears them after a commit.
    ''' </summary>
    Private _credSettingsBySiteModifiedDeleted As New Dictionary(Of Group, DataRow)
    ''' <summary>
    ''' Audit records written with each credential-site save; Save empties this list at the start of
    ''' every call and rebuilds it, so a retried save does not stack duplicate entries.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' The three cached audit records below are created the first time Save needs them and reused
    ''' on later attempts until AcceptChanges or RejectChanges sets them to Nothing. Their message
    ''' text is therefore fixed by the first attempt.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction
    Private _addedModifiedSystemTransaction As SystemTransaction

    ''' <summary>
    ''' For the six join-style owner types, the list counts as modified when it has any pending
    ''' addition or deletion; if it has none, the answer comes from the owner's own WasModified. For
    ''' Site and any other owner, the answer is True as soon as one contained group reports
    ''' WasModified. Example: a Door owner with no pending edits whose Door.WasModified is True
    ''' returns True, so Save goes on to rewrite the door's join rows.
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            Dim result As Boolean = False
            Select Case _parent.GetType
                Case GetType(CredentialSettingsBySite), GetType(AntiPassback), GetType(DualCustody), GetType(Present3), GetType(EPlexDoor), GetType(Door)
                    result = (addedItems.Count > 0) Or (deletedItems.Count > 0)
                    If Not result Then
                        Dim result2 As Boolean = False
                        Select Case _parent.GetType
                            Case GetType(AntiPassback)
                                result2 = CType(_parent, AntiPassback).WasModified
                            Case GetType(CredentialSettingsBySite)
                                ' If a credential-site owner has no Site, result2 stays False, so
                                ' only pending edits can make the list modified.
                                If CType(_parent, CredentialSettingsBySite).Site IsNot Nothing Then
                                    result2 = CType(_parent, CredentialSettingsBySite).Credential.WasModified
                                End If
                            Case GetType(DualCustody)
                                result2 = CType(_parent, DualCustody).WasModified
                            Case GetType(Present3)
                                result2 = CType(_parent, Present3).WasModified
                            Case GetType(EPlexDoor)
                                result2 = CType(_parent, EPlexDoor).WasModified
                            Case GetType(Door)
                                result2 = CType(_parent, Door).WasModified
                        End Select
                        result = result2
                    End If
                Case Else
                    For Each grp As Group In Items
                        If grp.WasModified Then
                            result = True
                            Exit For
                        End If
                    Next
            End Select
            Return result
        End Get
    End Property
    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property


    ''' <summary>
    ''' Used only by Create; it leaves _parent unset until Create assigns it, and it subscribes to
    ''' no events.
    ''' </summary>
    Private Sub New()
    End Sub
    ''' <summary>
    ''' The base collection is filled with the groups that GetAntiPassbackGroups returns for the
    ''' owner's ID and its Parent.Parent. The handlers are attached to shared events, so every live
    ''' list receives every notification and filters by owner ID; the shared events keep this
    ''' instance reachable until Dispose removes them.
    ''' </summary>
    Protected Friend Sub New(ByVal antipassback As AntiPassback)
        MyBase.New(JoinAntiPassbackGroups.GetAntiPassbackGroups(antipassback.ID, antipassback.Parent.Parent))
        _parent = antipassback
        AddHandler JoinAntiPassbackGroups.AntiPassbackGroupRemoved, AddressOf AntipassbackGroupRemoved
        AddHandler JoinAntiPassbackGroups.AntiPassbackGroupAdded, AddressOf AntipassbackGroupAdded
    End Sub
    Protected Friend Sub New(ByVal credentialSettingsBySite As CredentialSettingsBySite)
        ' The join rows are keyed by the ID of the settings object's Parent, cast to Base,
        ' together with the settings' Site.
        MyBase.New(JoinCredentialSiteGroups.GetCredentialSiteGroups(CType(credentialSettingsBySite.Parent, Base).ID, credentialSettingsBySite.Site))
        _parent = credentialSettingsBySite
        AddHandler JoinCredentialSiteGroups.CredentialSiteGroupDeleted, AddressOf CredentialSiteGroupRemoved
        AddHandler JoinCredentialSiteGroups.CredentialSiteGroupAdded, AddressOf CredentialSiteGroupAdded
    End Sub
    ''' <summary>
    ''' _type is stored so that Save, Refresh and the event handlers work only on rows of this
    ''' assignment type; the DualCustody events go straight to the generic GroupRemoved/GroupAdded,
    ''' which receive the type as their optional argument.
    ''' </summary>
    Protected Friend Sub New(ByVal dualCustody As DualCustody, ByVal type As Integer)
        MyBase.New(JoinDualCustodyGroups.GetDualCustodyGroups(dualCustody.ID, dualCustody.Parent.Parent.Parent, type))
        _parent = dualCustody
        _type = type
        AddHandler JoinDualCustodyGroups.DualCustodyGroupRemoved, AddressOf GroupRemoved
        AddHandler JoinDualCustodyGroups.DualCustodyGroupAdded, AddressOf GroupAdded
    End Sub
    Protected Friend Sub New(ByVal present3 As Present3, ByVal type As Integer)
        MyBase.New(JoinPresent3Groups.GetPresent3Groups(present3, type))
        _parent = present3
        _type = type
        AddHandler JoinPresent3Groups.P3GroupAssignmentAdded, AddressOf GroupAdded
        AddHandler JoinPresent3Groups.P3GroupAssignmentRemoved, AddressOf GroupRemoved
    End Sub
    ''' <summary>
    ''' Site lists are the only ones that refresh on a timer, and the timer starts as soon as the
    ''' list is constructed.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(JoinSiteGroups.GetSiteGroups(site))
        _parent = site
        AddHandler JoinSiteGroups.SiteGroupChanged, AddressOf SiteGroupChanged_Handler
        Me.RefreshTimer.Start()
    End Sub
    Protected friend Sub New(door As EPlexDoor)
        MyBase.New(JoinEPlexPresent3Groups.GetPresent3Groups(door.ID, door.Parent.Parent))
        _parent = door
        AddHandler JoinEPlexPresent3Groups.EPlexPresent3GroupRemoved, AddressOf EPlexDoorGroupRemoved
        AddHandler JoinEPlexPresent3Groups.EPlexPresent3GroupAdded, AddressOf EPlexDoorGroupAdded
    End Sub
    Protected friend Sub New(d As Door)
        MyBase.New(JoinFirstPersonInGroups.GetFirstPersonInGroups(d.ID, d.Parent.Parent))
        _parent = d
        AddHandler JoinFirstPersonInGroups.FirstPersonInGroupRemoved, AddressOf FirstPersonInGroupRemoved
        AddHandler JoinFirstPersonInGroups.FirstPersonInGroupAdded, AddressOf FirstPersonInGroupAdded
    End Sub


    ''' <summary>
    ''' Public entry point that owns the transaction: it checks the Edit-Groups role, opens a fresh
    ''' connection, runs Save(transaction), and commits. Only after a successful commit does it
    ''' accept changes and reload.
    ''' </summary>
    Public Sub Save()
        ' The current principal must be a ValvivioPrincipal; otherwise TryCast yields Nothing and
        ' the IsInRole call throws.
        Dim principal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If Not principal.IsInRole("Edit-Groups") Then
            Throw New Security.SecurityException(String.Format(Utils.GetResource("NoPermissionToEdit"), Utils.GetResource("Groups")))
        End If

        Dim ok = False
        ' When the database is flagged unreachable, Save returns without saving or throwing, and
        ' every pending edit stays tracked.
        If DatabaseState.CanConnect Then
            Using DBConnection = DAL.Common.GetNewConnection()
                Try
                    DBConnection.Open()
                Catch ex As Exception
                    ErrorManagement.LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub
                End Try

                Using dbtrans = DBConnection.BeginTransaction()
                    Try
                        Save(dbtrans)
                        dbtrans.Commit()
                        ok = True
                    Catch ex3 As DBConcurrencyException
                        dbtrans.Rollback()
                        Throw New ValvivioConcurrencyException
                    Catch ex4 As SqlClient.SqlException
                        dbtrans.Rollback()
                        ' These three SQL Server error numbers are reported to the caller as a
                        ' concurrency conflict; any other SQL error is logged and wrapped in a
                        ' generic saving error.
                        If ex4.Number = 2627 Or ex4.Number = 2601 Or ex4.Number = 547 Then
                            Throw New ValvivioConcurrencyException
                        Else
                            ErrorManagement.LogError(ex4.ToString)
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex4)
                        End If
                    Catch ex4 As Exception
                        ErrorManagement.LogError($"{ex4.ToString}{Environment.NewLine}{ex4.StackTrace}{Environment.NewLine}")
                        dbtrans.Rollback()
                        Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex4)
                    End Try
                End Using
                ' AcceptChanges runs first so that the row states are committed and the tracking
                ' is emptied before Refresh reloads from the database.
                If ok Then
                    AcceptChanges()
                    Refresh()
                End If
            End Using
        End If
    End Sub
    ''' <summary>
    ''' Writes this list's pending changes inside the caller's transaction without committing or
    ''' accepting them; the caller must call AcceptChanges after its own commit. Nothing happens
    ''' unless WasModified is True, and validation errors are collected and thrown together before
    ''' any row is written.
    ''' </summary>
    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        Dim errorMessage As New List(Of ValvivioValidationError)
        If WasModified Then
            If Not Me.Validate(errorMessage) Then
                Throw New ValvivioValidationException(errorMessage)
            End If

            ' The Present3, AntiPassback, DualCustody, EPlexDoor and Door branches use the same
            ' strategy: delete all of the owner's rows in the database, then insert a row for
            ' every current item. Because of that, pending deletions need no separate handling in
            ' these branches.
            Select Case _parent.GetType
                Case GetType(Present3)
                    Dim dr As DataRow
                    Dim rows As New List(Of DataRow)
                    ' Every item ends up with a row: the pending row from addedItems if there is
                    ' one, otherwise an existing in-memory row from Find, otherwise a newly
                    ' created row. The chosen row is stored in addedItems, so it stays tracked if
                    ' the transaction later fails.
                    For Each grp In Items
                        If addedItems.ContainsKey(grp) = False Then
                            dr = JoinPresent3Groups.Find(_parent.id, grp.ID, _type)
                            If dr Is Nothing Then
                                dr = JoinPresent3Groups.Create(_parent.ID, grp.ID, _type)
                            End If
                            addedItems.Add(grp, dr)
                        Else
                            dr = addedItems(grp)
                        End If
                        ' Rows loaded from the database must be turned back into inserts, because
                        ' the clear below removes them from the table. SetAdded only works on an
                        ' Unchanged row, so RejectChanges first returns a Modified or Deleted row
                        ' to Unchanged. Rows that are already Added are skipped, since
                        ' RejectChanges would detach them. Example: items A (pending, Added) and B
                        ' (loaded, Unchanged) give two Added rows.
                        If dr.RowState <> DataRowState.Added Then
                            dr.RejectChanges()
                            dr.SetAdded()
                        End If
                        rows.Add(dr)
                    Next

                    ' Only the rows for this Present3 ID and this _type are cleared; rows of other
                    ' assignment types are left in place.
                    JoinPresent3Groups.ClearOldRangeFromDatabase(CType(Parent, Present3).ID, _type, transaction)
                    JoinPresent3Groups.Save(rows.ToArray, transaction)
                Case GetType(AntiPassback)
                    Dim dr As DataRow
                    Dim rows As New List(Of DataRow)
                    For Each grp In Items
                        If addedItems.ContainsKey(grp) = False Then
                            dr = JoinAntiPassbackGroups.Find(_parent.id, grp.ID)
                            If dr Is Nothing Then
                                dr = JoinAntiPassbackGroups.Create(_parent.ID, grp.ID)
                            End If
                            addedItems.Add(grp, dr)
                        Else
                            dr = addedItems(grp)
                        End If
                        If dr.RowState <> DataRowState.Added Then
                            dr.RejectChanges()
                            dr.SetAdded()
                        End If
                        rows.Add(dr)
                    Next

                    JoinAntiPassbackGroups.ClearOldRangeFromDatabase(CType(Parent, AntiPassback).ID, transaction)
                    JoinAntiPassbackGroups.Save(rows.ToArray, transaction)
                Case GetType(DualCustody)
                    Dim dr As DataRow
                    Dim rows As New List(Of DataRow)
                    For Each grp In Items
                        If addedItems.ContainsKey(grp) = False Then
                            dr = JoinDualCustodyGroups.Find(_parent.id, grp.ID, _type)
                            If dr Is Nothing Then
                                dr = JoinDualCustodyGroups.Create(_parent.ID, grp.ID, _type)
                            End If
                            addedItems.Add(grp, dr)
                        Else
                            dr = addedItems(grp)
                        End If
                        If dr.RowState <> DataRowState.Added Then
                            dr.RejectChanges()
                            dr.SetAdded()
                        End If
                        rows.Add(dr)
                    Next

                    ' The range to clear is keyed by the owning Door's ID (the DualCustody's
                    ' Parent) and _type, while the rows above are found and created with the
                    ' DualCustody's own ID.
                    JoinDualCustodyGroups.ClearOldRangeFromDatabase(CType(CType(Parent, DualCustody).Parent, Door).ID, _type, transaction)
                    JoinDualCustodyGroups.Save(rows.ToArray, transaction)
                ' Unlike the join branches, this branch writes only the pending changes: it
                ' deletes the removed rows, saves the added rows, saves the rows gathered by
                ' CredModifiedDeleted, and records an audit transaction for each kind of change.
                Case GetType(CredentialSettingsBySite)
                    Dim credSettingsBySite = CType(_parent, CredentialSettingsBySite)

                    _systemTransactions.RejectChanges()
                    _systemTransactions.Clear()

                    If deletedItems.Count > 0 Then
                        Dim sysTransText As New Text.StringBuilder
                        sysTransText.Append($"Credential ({credSettingsBySite.Credential}) in site ({credSettingsBySite.Site}) removed from groups:{Environment.NewLine}")

                        Dim deletedGroups As New List(Of Group)
                        For Each kvp In deletedItems
                            ' Groups whose row lookup returned Nothing are skipped here and are
                            ' left out of the audit message.
                            If kvp.Value IsNot Nothing Then
                                deletedGroups.Add(kvp.Key)
                                sysTransText.AppendLine(kvp.Key.ToString)
                                ' The row is marked deleted and then saved right away inside the
                                ' transaction, one row at a time.
                                JoinCredentialSiteGroups.Delete(kvp.Value)
                                JoinCredentialSiteGroups.Save(kvp.Value, transaction)
                            End If
                        Next

                        ' The deletion audit record is built once; it is not put into
                        ' _systemTransactions but is saved on its own further down.
                        If _deletedSystemTransaction Is Nothing Then
                            Dim additionalObjects As New List(Of Object)
                            additionalObjects.Add(credSettingsBySite.Credential)
                            additionalObjects.AddRange(deletedGroups)
                            _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Valvivio.Enums.SystemTransactionType.Updated,
                                                                                                additionalObjects, site:=credSettingsBySite.Site,
                                                                                                msg:=sysTransText.ToString)
                        End If
                    End If

                    If addedItems.Count > 0 Then
                        Dim sysTransText As New Text.StringBuilder
                        sysTransText.Append($"Credential ({credSettingsBySite.Credential}) in site ({credSettingsBySite.Site}) added to groups:{Environment.NewLine}")

                        Dim addedGroups As New List(Of Group)
                        For Each kvp In addedItems
                            If kvp.Value IsNot Nothing Then
                                addedGroups.Add(kvp.Key)
                                sysTransText.AppendLine(kvp.Key.ToString)
                                JoinCredentialSiteGroups.Save(kvp.Value, transaction)
                            End If
                        Next

                        ' The same reuse rule applies here.
                        If _addedSystemTransaction Is Nothing Then
                            Dim additionalObjects As New List(Of Object)
                            additionalObjects.Add(credSettingsBySite.Credential)
                            additionalObjects.AddRange(addedGroups)
                            _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Valvivio.Enums.SystemTransactionType.Updated,
                                                                                              additionalObjects, site:=credSettingsBySite.Site,
                                                                                              msg:=sysTransText.ToString)
                        End If

                        _systemTransactions.Add(_addedSystemTransaction)
                    End If

                    ' These rows are saved the same way as additions, and their audit message uses
                    ' the same wording as the added branch.
                    If _credSettingsBySiteModifiedDeleted.Count > 0 Then
                        Dim sysTransText As New Text.StringBuilder
                        sysTransText.Append($"Credential ({credSettingsBySite.Credential}) in site ({credSettingsBySite.Site}) added to groups:{Environment.NewLine}")

                        Dim addedGroups As New List(Of Group)
                        For Each kvp In _credSettingsBySiteModifiedDeleted
                            If kvp.Value IsNot Nothing Then
                                addedGroups.Add(kvp.Key)
                                sysTransText.AppendLine(kvp.Key.ToString)
                                JoinCredentialSiteGroups.Save(kvp.Value, transaction)
                            End If
                        Next

                        If _addedModifiedSystemTransaction Is Nothing Then
                            Dim additionalObjects As New List(Of Object)
                            additionalObjects.Add(credSettingsBySite.Credential)
                            additionalObjects.AddRange(addedGroups)
                            _addedModifiedSystemTransaction = PropertyHistory.CreateSystemTransaction(Valvivio.Enums.SystemTransactionType.Updated,
                                                                                                      additionalObjects, site:=credSettingsBySite.Site,
                                                                                                      msg:=sysTransText.ToString)
                        End If

                        _systemTransactions.Add(_addedModifiedSystemTransaction)
                    End If


                    If _deletedSystemTransaction IsNot Nothing Then
                        _deletedSystemTransaction.Save(transaction)
                    End If

                    _systemTransactions.Save(transaction)

                ' Site owners save the groups themselves as well as the join rows; see
                ' SaveSiteGroups.
                Case GetType(Site)
                    SaveSiteGroups(transaction)

                Case GetType(EPlexDoor)
                    Dim dr As DataRow
                    Dim rows As New List(Of DataRow)
                    For Each grp In Items
                        If addedItems.ContainsKey(grp) = False Then
                            dr = JoinEPlexPresent3Groups.Find(_parent.id, grp.ID)
                            If dr Is Nothing Then
                                dr = JoinEPlexPresent3Groups.Create(_parent.ID, grp.ID)
                            End If
                            addedItems.Add(grp, dr)
                        Else
                            dr = addedItems(grp)
                        End If
                        If dr.RowState <> DataRowState.Added Then
                            dr.RejectChanges()
                            dr.SetAdded()
                        End If
                        rows.Add(dr)
                    Next

                    JoinEPlexPresent3Groups.ClearOldRangeFromDatabase(CType(Parent, EPlexDoor).ID, transaction)
                    JoinEPlexPresent3Groups.Save(rows.ToArray, transaction)
                ' Same delete-and-reinsert strategy as the other join branches, keyed by the
                ' Door's ID.
                Case GetType(Door)
                    Dim rows As New List(Of DataRow)
                    For Each grp In Items
                        Dim dr As DataRow
                        If addedItems.ContainsKey(grp) = False Then
                            dr = JoinFirstPersonInGroups.Find(CType(_parent, Door).ID, grp.ID)
                            If dr Is Nothing Then
                                dr = JoinFirstPersonInGroups.Create(CType(_parent, Door).ID, grp.ID)
                            End If
                            addedItems.Add(grp, dr)
                        Else
                            dr = addedItems(grp)
                        End If
                        If dr.RowState <> DataRowState.Added Then
                            dr.RejectChanges()
                            dr.SetAdded()
                        End If
                        rows.Add(dr)
                    Next

                    JoinFirstPersonInGroups.ClearOldRangeFromDatabase(CType(_parent, Door).ID, transaction)
                    JoinFirstPersonInGroups.Save(rows.ToArray, transaction)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Undoes every pending edit and returns the list to its last accepted contents. Pending
    ''' additions are removed through Remove, which goes through the overridden RemoveItem; that
    ''' method rejects the new row and drops its addedItems entry. Pending deletions are restored
    ''' with MyBase.Add, so they are not tracked again as additions.
    ''' </summary>
    Public Sub RejectChanges()
        Select Case _parent.GetType
            Case GetType(AntiPassback), GetType(CredentialSettingsBySite), GetType(Present3), GetType(EPlexDoor), GetType(Door)
                ' A ToArray snapshot is taken because Remove leads to RemoveItem, which deletes
                ' entries from addedItems while this loop is running.
                For Each kvp In addedItems.ToArray
                    Remove(kvp.Key)
                Next
                For Each kvp In deletedItems.ToArray
                    ' The ?. operator is needed here because deletions recorded for these owner
                    ' types can carry a Nothing row.
                    kvp.Value?.RejectChanges()
                    MyBase.Add(kvp.Key)
                Next
            Case GetType(DualCustody)
                For Each kvp In addedItems.ToArray
                    Remove(kvp.Key)
                Next
                For Each kvp In deletedItems.ToArray
                    kvp.Value.RejectChanges()
                    ' Checking first stops a group that is already present from being added a
                    ' second time.
                    If Not Items.Contains(kvp.Key) Then
                        MyBase.Add(kvp.Key)
                    End If
                Next
            ' For Site owners only the pending deletions are restored; each group then rolls back
            ' its own property edits.
            Case GetType(Site)
                For Each kvp In deletedItems.ToArray
                    kvp.Value.RejectChanges()
                    MyBase.Add(kvp.Key)
                Next
                For Each grp As Group In Items
                    grp.RejectChanges()
                Next
        End Select


        ' The tracking is cleared only after the per-type passes above, because those passes read
        ' it.
        addedItems.Clear()
        deletedItems.Clear()

        ' The cached audit entries are dropped here, so the next Save builds fresh ones.
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        _addedSystemTransaction = Nothing
        _addedModifiedSystemTransaction = Nothing

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()
        End If
    End Sub
    ''' <summary>
    ''' Reloads the owner's assignments through the matching DAL Populate. With keepChanges False,
    ''' pending edits are discarded first. With keepChanges True, which is what the timer uses, both
    ''' the flag and the current WasModified are passed on. Owner types that are not listed fall to
    ''' a plain group reload by owner ID.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        Select Case _parent.GetType()
            Case GetType(CredentialSettingsBySite)
                Dim credSettingsBySite = CType(_parent, CredentialSettingsBySite)
                ' Rejecting first means the WasModified value passed to Populate below is computed
                ' from the reverted state.
                If keepChanges = False Then
                    Me.RejectChanges()
                End If
                If credSettingsBySite.Site IsNot Nothing Then
                    JoinCredentialSiteGroups.Populate(credSettingsBySite.Credential.ID, credSettingsBySite.Site.ID, keepChanges, Me.WasModified)
                    ' After a reload that kept local changes, any item whose join row is still in
                    ' the Added state but is not tracked is put back into addedItems, so the next
                    ' Save writes it. Example: group G is in Items with an Added row and no
                    ' addedItems entry, so it becomes tracked.
                    If keepChanges And Me.WasModified Then
                        For Each grp In Items
                            If addedItems.ContainsKey(grp) = False Then
                                Dim newRow = JoinCredentialSiteGroups.Find(credSettingsBySite.Credential.ID, credSettingsBySite.Site.ID, grp.ID)
                                If newRow IsNot Nothing Then
                                    If newRow.RowState = DataRowState.Added Then
                                        addedItems.Add(grp, newRow)
                                    End If
                                End If
                            End If
                        Next
                    End If
                End If

            Case GetType(AntiPassback)
                JoinAntiPassbackGroups.Populate(_parent.id, keepChanges, WasModified)
            Case GetType(DualCustody)
                JoinDualCustodyGroups.Populate(_parent.id, _type, keepChanges, WasModified)
            Case GetType(Present3)
                JoinPresent3Groups.Populate(_parent.id, _type, keepChanges, WasModified)
            Case GetType(Site)
                Dim site = CType(_parent, Site)
                ' The maximum row version is read before the join rows are reloaded, and each
                ' group then compares itself against that value through CheckForChanges.
                Dim groupRowVersion = DAL.Group.GetMaxRowVersion(site.ID)
                JoinSiteGroups.Populate(site.ID, keepChanges)
                For Each grp In Items
                    grp.CheckForChanges(groupRowVersion)
                Next
                ' Access levels are refreshed only when they are already loaded, so a timer tick
                ' never forces them to load.
                If site.DoorGroupAccessLevelsAreLoaded Then
                    site.RefreshDoorGroupAccessLevels()
                End If
                If site.ElevatorGroupAccessLevelsAreLoaded Then
                    site.RefreshElevatorGroupAccessLevels()
                End If
            Case GetType(EPlexDoor)
                JoinEPlexPresent3Groups.Populate(_parent.ID, keepChanges, WasModified)
            Case GetType(Door)
                JoinFirstPersonInGroups.Populate(CType(_parent, Door).ID, keepChanges, WasModified)
            Case Else
                DAL.Group.Populate(_parent.ID)
        End Select
    End Sub
    ''' <summary>
    ''' Returns True when no errors are collected. When the list is unmodified, nothing is checked.
    ''' If the caller passes a list that already holds errors, the result is False even when this
    ''' list adds none.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If WasModified Then
            If validationErrors Is Nothing Then
                validationErrors = New List(Of ValvivioValidationError)
            End If

            ' Each group appends its own errors to the shared list, so the caller receives all the
            ' problems at once.
            For Each group In Items
                group.Validate(validationErrors)
            Next

            If TypeOf _parent Is CredentialSettingsBySite Then
                ' A credential must stay in at least one group per site unless its settings are
                ' marked for deletion, and it may be in at most CredentialSettingsBySite.MaxGroups
                ' groups.
                If Me.Items.Count = 0 AndAlso Not CType(_parent, CredentialSettingsBySite).MarkedForDeletion Then
                    validationErrors.Add(New ValvivioValidationError(_parent, New String() {"AssignedGroups"}, Utils.GetResource("NoAssignedGroups")))
                End If
                If Me.Items.Count > CredentialSettingsBySite.MaxGroups Then
                    validationErrors.Add(New ValvivioValidationError(_parent, New String() {"AssignedGroups"}, String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), CredentialSettingsBySite.MaxGroups)))
                End If
            End If
        End If
        Return validationErrors Is Nothing OrElse validationErrors.Count = 0
    End Function
    ''' <summary>
    ''' Marks every current group as removed, for use when the owner itself is being deleted. In the
    ''' join branches, a group that was only pending addition is simply dropped; any other group is
    ''' recorded with its found row, and for AntiPassback, DualCustody and EPlexDoor that row is
    ''' marked deleted. Me.Clear then runs the ClearItems override, which rebuilds deletedItems from
    ''' Items for several owner types.
    ''' </summary>
    Protected Friend Sub Delete()
        Dim sysTransText As New Text.StringBuilder
        Select Case _parent.GetType
            Case GetType(AntiPassback)
                For Each grp In Items
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    Else
                        deletedItems.Add(grp, JoinAntiPassbackGroups.Find(_parent.ID, grp.ID))
                    End If
                Next
                For Each dr As DataRow In deletedItems.Values
                    JoinAntiPassbackGroups.Delete(dr)
                Next
            Case GetType(DualCustody)
                For Each grp In Items
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    Else
                        deletedItems.Add(grp, JoinDualCustodyGroups.Find(_parent.ID, grp.ID, _type))
                    End If
                Next
                For Each dr As DataRow In deletedItems.Values
                    JoinDualCustodyGroups.Delete(dr)
                Next
            Case GetType(Site)
                For Each grp In Items
                    ' For Site owners, each group's site join row is deleted, the group is
                    ' deleted, and both are recorded so that SaveSiteGroups takes its deletion
                    ' path.
                    Dim dr = JoinSiteGroups.Find(CType(grp.Parent, Site).ID, grp.ID)
                    JoinSiteGroups.Delete(dr)
                    grp.Delete()
                    deletedItems.Add(grp, dr)
                Next
            Case GetType(EPlexDoor)
                For Each grp In Items
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    Else
                        deletedItems.Add(grp, JoinEPlexPresent3Groups.Find(_parent.ID, grp.ID))
                    End If
                Next
                For Each dr As DataRow In deletedItems.Values
                    JoinEPlexPresent3Groups.Delete(dr)
                Next
            Case GetType(Door)
                For Each grp In Items
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    Else
                        deletedItems.Add(grp, JoinFirstPersonInGroups.Find(CType(_parent, Door).ID, grp.ID))
                    End If
                Next
        End Select

        ' The cached deletion audit record is dropped without rolling it back, and the list of
        ' audit records is emptied, so the next Save builds fresh ones.
        _deletedSystemTransaction = Nothing
        _systemTransactions.Clear()

        Me.Clear()
    End Sub
    ''' <summary>
    ''' Works only for credential-site owners: the unconditional casts throw for any other owner.
    ''' Calling it twice before AcceptChanges throws ArgumentException, because Dictionary.Add
    ''' rejects a group that is already present.
    ''' </summary>
    Friend Sub CredModifiedDeleted()
        For Each grp In Me.Items
            Dim modDelDA = JoinCredentialSiteGroups.CredModifiedDeleted(CType(_parent, CredentialSettingsBySite).Credential.ID, CType(_parent, CredentialSettingsBySite).Site.ID, grp.ID)
            If modDelDA IsNot Nothing Then
                _credSettingsBySiteModifiedDeleted.Add(grp, modDelDA)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Called after a successful commit. It commits the in-memory row states, so deleted rows leave
    ''' their tables and added rows become Unchanged, then it clears the tracking and the cached
    ''' audit records. Called without a commit, it would make the in-memory data look saved.
    ''' </summary>
    Friend Sub AcceptChanges()
        Select Case _parent.GetType
            Case GetType(AntiPassback), GetType(CredentialSettingsBySite), GetType(DualCustody), GetType(Present3), GetType(EPlexDoor), GetType(Door)
                For Each dr In deletedItems.Values
                    ' Rows that are already detached, or missing, are skipped.
                    If dr IsNot Nothing AndAlso dr.RowState <> DataRowState.Detached Then
                        dr.AcceptChanges()
                    End If
                Next
                For Each dr In addedItems.Values
                    If dr IsNot Nothing Then
                        dr.AcceptChanges()
                    End If
                Next

                If TypeOf _parent Is CredentialSettingsBySite Then
                    _credSettingsBySiteModifiedDeleted.Clear()
                End If
            ' Site owners accept each group's own edits, and also accept both the deleted group
            ' and its join row.
            Case GetType(Site)
                For Each grp As Group In Items
                    grp.AcceptChanges()
                Next
                For Each kvp In deletedItems
                    kvp.Key.AcceptChanges()
                    kvp.Value.AcceptChanges()
                Next
        End Select

        addedItems.Clear()
        deletedItems.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        If _systemTransactions IsNot Nothing Then
            _systemTransactions.AcceptChanges()
            _systemTransactions.Clear()
        End If

        'System transactions
        _addedSystemTransaction = Nothing
        _deletedSystemTransaction = Nothing
        _addedSystemTransaction = Nothing
        _addedModifiedSystemTransaction = Nothing
    End Sub

    ''' <summary>
    ''' This is Shadows, not Overrides, so the checks and tracking apply only when Add is called
    ''' through a GroupList reference. A call made through a base-typed reference adds the group
    ''' untracked. The method rejects Nothing, duplicates, non-visitor groups for visitor users on
    ''' credentials, and additions beyond _parent.MaxGroups for Site and credential-site owners.
    ''' Example: with MaxGroups 5 and 5 items, the sixth Add throws before anything is tracked.
    ''' </summary>
    Public Shadows Sub Add(ByVal item As Group)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a group")
        End If

        If Me.Items.Contains(item) Then
            Throw New ArgumentException(Utils.GetDataValidationResource("GroupAlreadyExists"))
        End If

        If TypeOf _parent Is CredentialSettingsBySite AndAlso Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser") AndAlso Not item.IsVisitor Then
            Throw New ValidationException(Utils.GetDataValidationResource("MustBeVisitorGroup"))
        End If

        If TypeOf Parent Is Site OrElse TypeOf Parent Is CredentialSettingsBySite Then
            If Me.Items.Count >= _parent.MaxGroups Then
                Throw New ValidationException(String.Format(Utils.GetResource("ExceededMaxGroupsPerSite"), _parent.MaxGroups))
            End If
        End If
        ' allowedAsync becomes False only when a credential-site owner has no Site; in that case
        ' the group is neither tracked nor added.
        Dim allowedAsync = True
        'NEED TO CHECK IF GRP ALREADY MARKED FOR DELETION AND REMOVE FROM DELETION LIST
        If deletedItems.ContainsKey(item) Then
            deletedItems.Remove(item)
        Else

            Select Case _parent.GetType
                Case GetType(AntiPassback)
                    If deletedItems.ContainsKey(item) Then
                        deletedItems.Remove(item)
                    Else
                        If Not Items.Contains(item) Then
                            addedItems.Add(item, JoinAntiPassbackGroups.Create(_parent.ID, item.ID))
                        End If
                    End If
                Case GetType(DualCustody)
                    If deletedItems.ContainsKey(item) Then
                        deletedItems.Remove(item)
                    Else
                        If Not Items.Contains(item) Then
                            addedItems.Add(item, JoinDualCustodyGroups.Create(_parent.ID, item.ID, _type))
                        End If
                    End If
                Case GetType(CredentialSettingsBySite)

                    ' A credential without a card format can be refused here when
                    ' PushingEPlexDoorOverCap returns True for this site, credential and group;
                    ' the ValidationException is thrown before anything is tracked.
                    If CType(Parent, CredentialSettingsBySite).Credential.CardFormat Is Nothing AndAlso
                        DAL.EPlexDoor.PushingEPlexDoorOverCap(CType(_parent, CredentialSettingsBySite).Site,
                                                          CType(_parent, CredentialSettingsBySite).Credential.ID,
                                                          item.ID) Then
                        Throw New ValidationException(Utils.GetDataValidationResource("EPlexOverMaxWithGroupChange"))
                    End If

                    Dim credSettingsBySite As CredentialSettingsBySite = CType(_parent, CredentialSettingsBySite)
                    If credSettingsBySite.Site IsNot Nothing Then
                        addedItems.Add(item, JoinCredentialSiteGroups.Create(credSettingsBySite.Parent.ID, credSettingsBySite.Site.ID, item.ID))
                    Else
                        allowedAsync = False
                    End If
                Case GetType(Present3)
                    If deletedItems.ContainsKey(item) Then
                        deletedItems.Remove(item)
                    Else
                        If Not Items.Contains(item) Then
                            addedItems.Add(item, JoinPresent3Groups.Create(_parent.ID, item.ID, _type))
                        End If
                    End If

                    ' The Present3 owner is notified through ChildChanged after every Add.
                    CType(_parent, Present3).ChildChanged()

                Case GetType(Site)
                    ' Site additions always get a new join row; duplicates were already rejected
                    ' by the Contains check above.
                    addedItems.Add(item, JoinSiteGroups.Create(_parent.ID, item.ID))
                Case GetType(EPlexDoor)
                    If deletedItems.ContainsKey(item) Then
                        deletedItems.Remove(item)
                    Else
                        if Not Items.Contains(item) Then
                            addedItems.Add(item, JoinEPlexPresent3Groups.Create(_parent.ID, item.ID))
                        End If
                    End If
                Case GetType(Door)
                    If deletedItems.ContainsKey(item) Then
                        deletedItems.Remove(item)
                    Else
                        if Not Items.Contains(item) Then 
                            addedItems.Add(item, JoinFirstPersonInGroups.Create(CType(_parent, Door).ID, item.ID))
                        End If
                    End If
            End Select
        End If
        ' The group joins Items only after its tracking entry exists, so observers of the
        ' collection never see an untracked addition.
        If allowedAsync Then
            MyBase.Add(item)
        End If
      
    End Sub
    ''' <summary>
    ''' Runs on Clear while Items is still filled, recording the current groups as deletions before
    ''' the base collection empties. AntiPassback, Present3, EPlexDoor and Door discard earlier
    ''' tracking and record every item with its found row, which may be Nothing.
    ''' CredentialSettingsBySite rejects the rows of pending additions and keeps earlier deletions.
    ''' Site owners record nothing.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        Select Case _parent.GetType
            Case GetType(AntiPassback)
                addedItems.Clear()
                deletedItems.Clear()
                For Each grp In Items
                    deletedItems.Add(grp, JoinAntiPassbackGroups.Find(_parent.id, grp.ID))
                Next
            Case GetType(DualCustody)
                ' DualCustody first reverts to the last accepted contents, so the loop below
                ' records deletions only for saved groups that still have a row.
                RejectChanges()
                Dim dr As DataRow
                For Each grp In Items
                    dr = JoinDualCustodyGroups.Find(_parent.id, grp.ID, _type)
                    If dr IsNot Nothing Then
                        deletedItems.Add(grp, dr)
                    End If
                Next
            Case GetType(CredentialSettingsBySite)
                Dim credSettingsBySite = CType(_parent, CredentialSettingsBySite)
                For Each grp In Items
                    If addedItems.ContainsKey(grp) = False Then
                        ' Requires the owner's Site to be set, because its ID is read for every
                        ' group that is not pending addition.
                        deletedItems.Add(grp, JoinCredentialSiteGroups.Find(credSettingsBySite.Credential.ID, credSettingsBySite.Site.ID, grp.ID))
                    Else
                        addedItems(grp).RejectChanges()
                    End If
                Next
                addedItems.Clear()
            Case GetType(Present3)
                addedItems.Clear()
                deletedItems.Clear()
                For Each grp In Items
                    deletedItems.Add(grp, JoinPresent3Groups.Find(_parent.id, grp.ID, _type))
                Next
            Case GetType(EPlexDoor)
                addedItems.Clear()
                deletedItems.Clear()
                For Each grp In Items
                    deletedItems.Add(grp, JoinEPlexPresent3Groups.Find(_parent.id, grp.ID))
                Next
            Case GetType(Door)
                addedItems.Clear()
                deletedItems.Clear()
                For Each grp In Items
                    deletedItems.Add(grp, JoinFirstPersonInGroups.Find(CType(_parent, Door).ID, grp.ID))
                Next
        End Select

        MyBase.ClearItems()
    End Sub
    ''' <summary>
    ''' Collection removals such as Remove and RemoveAt arrive here. Site owners cannot lose groups
    ''' this way. An out-of-range index throws from Items.Item before any check runs. A pending
    ''' addition is cancelled by rejecting its Added row; any other group is recorded as a deletion
    ''' with its found row.
    ''' </summary>
    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        Dim grp = Items.Item(index)

        'Can't remove from Site
        If TypeOf _parent Is Site Then
            Throw New InvalidOperationException("Cannot remove groups from site")
        End If

        If grp Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a group")
        End If

        If Me.Items.Contains(grp) Then

            If addedItems.ContainsKey(grp) Then
                ' The user is adding this to the assigned groups by accident so
                ' he just want to remove it.
                addedItems(grp).RejectChanges()
                addedItems.Remove(grp)
                ' For DualCustody, cancelling a pending addition also records the saved row as a
                ' deletion when one exists and the group is not already recorded.
                If _parent.GetType = GetType(DualCustody) AndAlso Not deletedItems.ContainsKey(grp) Then
                    Dim dr = JoinDualCustodyGroups.Find(_parent.id, grp.ID, _type)
                    If dr IsNot Nothing Then
                        deletedItems.Add(grp, dr)
                    End If
                End If
            Else
                Select Case _parent.GetType
                    Case GetType(AntiPassback)
                        deletedItems.Add(grp, JoinAntiPassbackGroups.Find(_parent.ID, grp.ID))
                    Case GetType(DualCustody)
                        If Not deletedItems.ContainsKey(grp) Then
                            Dim dr = JoinDualCustodyGroups.Find(_parent.id, grp.ID, _type)
                            If dr IsNot Nothing Then
                                deletedItems.Add(grp, dr)
                            End If
                        End If
                    Case GetType(CredentialSettingsBySite)
                        Dim credSettingsBySite As CredentialSettingsBySite = CType(_parent, CredentialSettingsBySite)
                        deletedItems.Add(grp, JoinCredentialSiteGroups.Find(credSettingsBySite.Parent.ID, credSettingsBySite.Site.ID, grp.ID))
                    Case GetType(Present3)
                        deletedItems.Add(grp, JoinPresent3Groups.Find(_parent.ID, grp.ID, _type))
                        ' The Present3 owner is notified after the deletion is recorded.
                        CType(_parent, Present3).ChildChanged()
                    Case GetType(EPlexDoor)
                        deletedItems.Add(grp, JoinEPlexPresent3Groups.Find(_parent.ID, grp.ID))
                    Case GetType(Door)
                        deletedItems.Add(grp, JoinFirstPersonInGroups.Find(CType(_parent, Door).ID, grp.ID))
                End Select
            End If
            ' The base removal raises the collection-change notification after the tracking is
            ' updated.
            MyBase.RemoveItem(index)
        End If
    End Sub

    ''' <summary>
    ''' Builds an unsaved list of 511 groups numbered 1 to 511 for a new site; groups 1 to 16 are
    ''' active because of i &lt; 17. Each group goes through the shadowed Add, which for a Site
    ''' owner checks site.MaxGroups and creates a join row in addedItems. The site's MaxGroups
    ''' therefore has to be at least 511, or Add throws partway through. This list subscribes to no
    ''' events and runs no timer.
    ''' </summary>
    Public Shared Function Create(ByVal site As Site) As GroupList
        Dim results As New GroupList
        results._parent = site
        For i As Integer = 1 To 511
            Dim group As New Group(CUInt(i), site)
            If i < 17 Then
                group.Active = True
            End If
            results.Add(group)
        Next

        Return results
    End Function
    Friend Shared Sub InsertNewGroupsForSite(site As Site, transaction As System.Data.Common.DbTransaction)
        ' Creates the same 511 groups in the database, named with the localized Group prefix.
        ' The current principal must be a ValvivioPrincipal, or the cast throws.
        DAL.Group.CreateGroups(transaction, siteID:=site.ID, principalID:=CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).ID, namePrefix:=$"{Utils.GetResource("Group")} # ", maxGroups:=511)
    End Sub


    ''' <summary>
    ''' Adapter that matches the event signature and forwards to GroupRemoved with the default type
    ''' of -1.
    ''' </summary>
    Private Sub EPlexDoorGroupRemoved(ByVal parentID As Guid, ByVal groupID As Guid)
        GroupRemoved(parentID, groupID)
    End Sub
    Private Sub FirstPersonInGroupRemoved(parentID As Guid, groupID As Guid)
        GroupRemoved(parentID, groupID)
    End Sub
    Private Sub AntipassbackGroupRemoved(ByVal parentID As Guid, ByVal groupID As Guid)
        GroupRemoved(parentID, groupID)
    End Sub
    ''' <summary>
    ''' Applies a removal made elsewhere: only when parentID matches the owner, it drops any
    ''' tracking for the group and removes it through MyBase.RemoveItem, so no new deletion is
    ''' recorded. DualCustody and Present3 react only when the event's type equals _type. Site
    ''' owners, and a group that is not in Items, are ignored.
    ''' </summary>
    Private Sub GroupRemoved(ByVal parentID As Guid, ByVal groupID As Guid, Optional type As Integer = -1)
        If _parent.ID = parentID Then
            Select Case _parent.GetType
                Case GetType(AntiPassback), GetType(CredentialSettingsBySite), GetType(EPlexDoor), GetType(Door)
                    Dim grp = (From grpItems In Items Where grpItems.ID = groupID).FirstOrDefault

                    If grp IsNot Nothing Then
                        ' Need to deal with the addedItems list when the grp is deleted from the database
                        If addedItems.ContainsKey(grp) Then
                            addedItems.Remove(grp)
                        ElseIf deletedItems.ContainsKey(grp) Then
                            deletedItems.Remove(grp)
                        End If
                        MyBase.RemoveItem(Me.IndexOf(grp))
                    End If
                Case GetType(DualCustody), GetType(Present3)
                    If type = _type Then
                        Dim grp = (From grpItems In Items Where grpItems.ID = groupID).FirstOrDefault

                        If grp IsNot Nothing Then
                            ' Need to deal with the addedItems list when the grp is deleted from the database
                            If addedItems.ContainsKey(grp) Then
                                addedItems.Remove(grp)
                            ElseIf deletedItems.ContainsKey(grp) Then
                                deletedItems.Remove(grp)
                            End If
                            If TypeOf Parent Is Present3 Then
                                CType(Parent, Present3).ChildChanged()
                            End If
                            MyBase.RemoveItem(Me.IndexOf(grp))
                        End If
                    End If
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Adapter that forwards with type -1, which is the same value the optional parameter defaults
    ''' to.
    ''' </summary>
    Private Sub EPlexDoorGroupAdded(ByVal parentID As Guid, ByVal groupID As Guid)
        GroupAdded(parentID, groupID, -1)
    End Sub
    ''' <summary>
    ''' Because this call passes two Guids, it binds to the two-argument overload further down: VB
    ''' prefers a candidate that needs no optional default.
    ''' </summary>
    Private Sub FirstPersonInGroupAdded(parentID As Guid, groupID As Guid)
        GroupAdded(parentID, groupID)
    End Sub

    Private Sub AntipassbackGroupAdded(ByVal parentID As Guid, ByVal groupID As Guid)
        GroupAdded(parentID, groupID, -1)
    End Sub
    ''' <summary>
    ''' Applies an addition made elsewhere. It resolves the Group instance from the owning site's
    ''' Groups, so the same object is shared, and finds the site by walking the owner's Parent
    ''' chain; the depth of that chain depends on the owner type. Credential-site owners leave site
    ''' as Nothing, so nothing happens for them. If the group is not in the site's Groups and the
    ''' owner is a Site, a new Group is built from the DAL row.
    ''' </summary>
    Private Sub GroupAdded(ByVal parentID As Guid, ByVal groupID As Guid, Optional type As Integer = -1)
        If _parent.ID = parentID Then
            Dim grp As Group = Nothing
            Dim site As Site = Nothing
            Select Case _parent.GetType
                Case GetType(AntiPassback)
                    site = CType(_parent, AntiPassback).Parent.Parent
                Case GetType(DualCustody)
                    site = CType(_parent, DualCustody).Parent.Parent.Parent
                Case GetType(CredentialSettingsBySite)
                Case GetType(Site)
                    site = CType(_parent, Site)
                Case GetType(Present3)
                    site = CType(_parent, Present3).Parent.Parent.Parent
                Case GetType(EPlexDoor)
                    site = CType(_parent, EPlexDoor).Parent.Parent
                Case GetType(Door)
                    site = CType(CType(_parent, Door).Parent.Parent, Site)
            End Select
            If site IsNot Nothing Then
                grp = (From sitegrp In site.Groups Where sitegrp.ID = groupID).FirstOrDefault

                If grp IsNot Nothing Then
                    Select Case _parent.GetType
                        Case GetType(AntiPassback), GetType(CredentialSettingsBySite), GetType(Site), GetType(EPlexDoor), GetType(Door)
                            ' Pending tracking is discarded because the database now holds the
                            ' assignment; the group is added only if it is missing, so repeated
                            ' events do not duplicate it.
                            If addedItems.ContainsKey(grp) Then
                                addedItems.Remove(grp)
                            ElseIf deletedItems.ContainsKey(grp) Then
                                deletedItems.Remove(grp)
                            End If
                            If Not Items.Contains(grp) Then
                                MyBase.Add(grp)
                            End If
                        Case GetType(DualCustody)
                            If type = _type Then
                                ' DualCustody also rejects the pending rows before dropping them,
                                ' so no stale Added or Deleted row is left behind.
                                If addedItems.ContainsKey(grp) Then
                                    addedItems(grp).RejectChanges()
                                    addedItems.Remove(grp)
                                End If
                                If deletedItems.ContainsKey(grp) Then
                                    deletedItems(grp).RejectChanges()
                                    deletedItems.Remove(grp)
                                End If
                                If Not Items.Contains(grp) Then
                                    MyBase.Add(grp)
                                End If
                            End If
                        Case GetType(Present3)
                            If type = _type Then
                                If addedItems.ContainsKey(grp) Then
                                    addedItems.Remove(grp)
                                ElseIf deletedItems.ContainsKey(grp) Then
                                    deletedItems.Remove(grp)
                                End If
                                If Not Items.Contains(grp) Then
                                    MyBase.Add(grp)
                                End If
                            End If
                    End Select
                ElseIf TypeOf _parent Is Site Then
                    grp = New Group(DAL.Group.Find(groupID), CType(_parent, Site))
                    MyBase.Add(grp)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Door-only variant with no type argument. TryCast means a door whose Parent.Parent is not a
    ''' Site is ignored. A found group has its tracking discarded and is added if missing.
    ''' </summary>
    Private Sub GroupAdded (Door_ID as Guid, groupID as Guid)
        If _parent.GetType = GetType(Door) AndAlso CType(_parent, Door).ID = Door_ID Then
            Dim grp As Group = Nothing
            Dim site As Site = Nothing
            site = TryCast(CType(_parent, Door).Parent.Parent, Site)
            If site IsNot Nothing Then
                grp = (From sitegrp In site.Groups Where sitegrp.ID = groupID).FirstOrDefault
                If grp IsNot Nothing Then
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    ElseIf deletedItems.ContainsKey(grp) Then
                        deletedItems.Remove(grp)
                    End If
                    If Not Items.Contains(grp) Then
                        MyBase.Add(grp)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' For AntiPassback, EPlexDoor and Door owners, replaces the in-memory join row of every
    ''' untracked item with a newly created one tracked as added, so the next Save reinserts all of
    ''' them. Credential-site, Site, DualCustody and Present3 owners are left unchanged.
    ''' </summary>
    Friend Sub AddModifiedListToDatabase()
        For Each grp In Items
            Select Case _parent.GetType
                Case GetType(AntiPassback)
                    If addedItems.ContainsKey(grp) = False Then
                        JoinAntiPassbackGroups.RemoveRowFromMemory(_parent.ID, grp.ID)
                        addedItems.Add(grp, JoinAntiPassbackGroups.Create(_parent.ID, grp.ID))
                    End If
                Case GetType(CredentialSettingsBySite), GetType(Site)
                Case GetType(EPlexDoor)
                    If addedItems.ContainsKey(grp) = False Then
                        JoinEPlexPresent3Groups.RemoveRowFromMemory(_parent.ID, grp.ID)
                        addedItems.Add(grp, JoinEPlexPresent3Groups.Create(_parent.ID, grp.ID))
                    End If
                Case GetType(Door)
                    If Not addedItems.ContainsKey(grp) Then
                        JoinFirstPersonInGroups.RemoveRowFromMemory(CType(_parent, Door).ID, grp.ID)
                        addedItems.Add(grp, JoinFirstPersonInGroups.Create(CType(_parent, Door).ID, grp.ID))
                    End If
            End Select
        Next
    End Sub

    ''' <summary>
    ''' MyBase.Remove still goes through the overridden RemoveItem, so the removal is tracked and
    ''' throws for a Site owner.
    ''' </summary>
    Private Sub GroupRejected(ByVal item As Group)
        MyBase.Remove(item)
    End Sub

#Region "TIMER"
    ''' <summary>
    ''' Runs on a timer thread; it refreshes while keeping local edits, then re-applies the interval
    ''' from the settings so a changed refresh time takes effect.
    ''' </summary>
    Private Sub AutoRefresh(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Me.Refresh(True)

        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

#End Region

#Region "SITEGROUPS"
    ''' <summary>
    ''' Has two exclusive modes. When any group is pending deletion, only the deleted groups save
    ''' themselves; other edits wait for a later save. Otherwise every group writes its log entry
    ''' and contributes its rows through PreSave. Group rows are written before the join rows of new
    ''' assignments, or, when there are no additions, before endpoints are updated for groups whose
    ''' access template changed.
    ''' </summary>
    Private Sub SaveSiteGroups(transaction As System.Data.Common.DbTransaction)
        If deletedItems.Count = 0 Then
            Dim dataRows As New List(Of DataRow)
            For Each group As Group In Items
                group.SystemLogging(transaction)
                group.PreSave(dataRows)
            Next

            If addedItems.Count > 0 Then
                For Each kvp In addedItems
                    JoinSiteGroups.Add(kvp.Value)
                Next

                DAL.Group.Save(dataRows.ToArray, transaction)
                JoinSiteGroups.Save(addedItems.Values.ToArray, transaction)
            Else
                ' The groups to update are captured before the group rows are saved, so the list
                ' reflects the AccessTemplateChanged flags as they stood before the save.
                Dim itemsToUpdateOnAccessTemplateChange = Items.Where(Function(g) g.AccessTemplateChanged).ToList
                DAL.Group.Save(dataRows.ToArray, transaction)
                Jalvaro.Endpoints.UpdateOnGroupAccessTemplateChange(CType(Parent, Site).JalvaroSettings, itemsToUpdateOnAccessTemplateChange, transaction)
            End If
        Else
            For Each kvp In deletedItems
                kvp.Key.Save(transaction)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles a join row added elsewhere for this credential and site. A pending deletion is
    ''' cancelled and the group is put back. A pending addition is treated as confirmed: its local
    ''' row is rejected and its tracking dropped, and the group stays in Items. Otherwise the group
    ''' is simply added without tracking.
    ''' </summary>
    Private Sub CredentialSiteGroupAdded(ByVal row As DataRow)
        If CType(_parent, CredentialSettingsBySite).Site IsNot Nothing AndAlso row("Site_ID") = CType(_parent, CredentialSettingsBySite).Site.ID And row("Credential_ID") = CType(_parent, CredentialSettingsBySite).Credential.ID Then
            Dim grp = (From grpItems In CType(_parent, CredentialSettingsBySite).Site.Groups Where grpItems.ID = row("Group_ID")).FirstOrDefault

            If grp IsNot Nothing Then
                If deletedItems.Keys.Contains(grp) Then
                    deletedItems.Remove(grp)
                    MyBase.Add(grp)
                ElseIf addedItems.ContainsKey(grp) Then
                    addedItems(grp).RejectChanges()
                    addedItems.Remove(grp)

                Else
                    MyBase.Add(grp)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a removal made elsewhere for this credential. A group is matched on both its ID and
    ''' its parent's ID. If the group is present, pending-add tracking is dropped and the group is
    ''' removed through the base. If it is absent, a pending deletion of the same group is
    ''' cancelled.
    ''' </summary>
    Private Sub CredentialSiteGroupRemoved(ByVal GroupID As Guid, ByVal SiteID As Guid, ByVal credentialID As Guid)
        If CType(_parent, CredentialSettingsBySite).Credential.ID = credentialID Then
            Dim index = Items.ToList.FindIndex(Function(x) x.ID = GroupID And x.Parent.ID = SiteID)
            If index >= 0 And index < Items.Count Then
                Dim grp = Items(index)
                If index >= 0 Then
                    ' Need to deal with the addedItems list when the grp is deleted from the database
                    If addedItems.ContainsKey(grp) Then
                        addedItems.Remove(grp)
                    End If
                    MyBase.RemoveItem(index)
                End If
            ElseIf index < 0 Then
                Dim group = (From grpItems In CType(_parent, CredentialSettingsBySite).Site.Groups Where grpItems.ID = GroupID).FirstOrDefault
                If group IsNot Nothing Then
                    If deletedItems.ContainsKey(group) Then
                        deletedItems.Remove(group)
                    End If
                End If
            End If
        End If
    End Sub
    Private Sub SiteGroupChanged_Handler(ByVal e As DataRowChangeEventArgs)
        ' The values of a Deleted row can only be read through the Original version; reading the
        ' Current version would throw, so the version is chosen from the row state.
        Dim version = If(e.Row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
        If e.Row.RowState <> DataRowState.Detached AndAlso CType(_parent, Site).ID = e.Row.Field(Of Guid)("Site_ID", version) Then
            Dim id = e.Row.Field(Of Guid)("Group_ID", version)
            Dim groupRemove As Group = Nothing

            ' The search runs in parallel and stops once the matching ID is found; groupRemove
            ' stays Nothing if no group matches.
            Parallel.ForEach(Of Group)(Items.AsParallel, Sub(group As Group, [loop] As ParallelLoopState)
                                                             If group.ID = id Then
                                                                 [loop].Stop()
                                                                 groupRemove = group
                                                             End If
                                                         End Sub)

            Select Case e.Action
                Case DataRowAction.Add
                    If groupRemove Is Nothing Then
                        ' A newly added site join row with no matching group builds a Group from
                        ' the DAL and adds it without tracking, because the row already exists.
                        MyBase.Add(New Group(DAL.Group.Find(e.Row.Field(Of Guid)("Group_ID", version)), CType(_parent, Site)))
                    Else
                        If deletedItems.ContainsKey(groupRemove) Then
                            deletedItems.Remove(groupRemove)
                        End If
                        If Not addedItems.ContainsKey(groupRemove) Then
                            addedItems.Remove(groupRemove)
                        End If
                    End If
                Case DataRowAction.Delete
                    If Not TypeOf _parent Is Site AndAlso groupRemove IsNot Nothing Then
                        MyBase.RemoveItem(Me.IndexOf(groupRemove))
                    End If
            End Select

        End If
    End Sub

#End Region

    ''' <summary>
    ''' Stops and disposes the timer and removes exactly the handlers that the constructor for this
    ''' owner type attached. Items.Clear works on the inner list directly, so it bypasses the
    ''' ClearItems override, records no deletions and raises no change notifications.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                If _refreshTimer IsNot Nothing Then
                    _refreshTimer.Stop()
                    RemoveHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
                    _refreshTimer.Dispose()
                End If

                'Cleanup Events
                Select Case _parent.GetType
                    Case GetType(AntiPassback)
                        RemoveHandler JoinAntiPassbackGroups.AntiPassbackGroupRemoved, AddressOf AntipassbackGroupRemoved
                        RemoveHandler JoinAntiPassbackGroups.AntiPassbackGroupAdded, AddressOf AntipassbackGroupAdded
                    Case GetType(CredentialSettingsBySite)
                        RemoveHandler JoinCredentialSiteGroups.CredentialSiteGroupDeleted, AddressOf CredentialSiteGroupRemoved
                        RemoveHandler JoinCredentialSiteGroups.CredentialSiteGroupAdded, AddressOf CredentialSiteGroupAdded
                    Case GetType(DualCustody)
                        RemoveHandler JoinDualCustodyGroups.DualCustodyGroupRemoved, AddressOf GroupRemoved
                        RemoveHandler JoinDualCustodyGroups.DualCustodyGroupAdded, AddressOf GroupAdded
                    Case GetType(Present3)
                        RemoveHandler JoinPresent3Groups.P3GroupAssignmentAdded, AddressOf GroupAdded
                        RemoveHandler JoinPresent3Groups.P3GroupAssignmentRemoved, AddressOf GroupRemoved
                    Case GetType(Site)
                        RemoveHandler JoinSiteGroups.SiteGroupChanged, AddressOf SiteGroupChanged_Handler
                    Case GetType(EPlexDoor)
                        RemoveHandler JoinEPlexPresent3Groups.EPlexPresent3GroupRemoved, AddressOf EPlexDoorGroupRemoved
                        RemoveHandler JoinEPlexPresent3Groups.EPlexPresent3GroupAdded, AddressOf EPlexDoorGroupAdded
                    Case GetType(Door)
                        RemoveHandler JoinFirstPersonInGroups.FirstPersonInGroupRemoved, AddressOf FirstPersonInGroupRemoved
                        RemoveHandler JoinFirstPersonInGroups.FirstPersonInGroupAdded, AddressOf FirstPersonInGroupAdded
                End Select

                ' Dispose managed resources; only a site list owns its groups.
                If TypeOf _parent Is Site Then
                    For Each mng In Items
                        mng.Dispose() 'Dispose managed
                    Next
                End If
                Items.Clear() 'Free memory
            End If
        End If
        ' disposedValue is set even when disposing is False, so a later Dispose(True) call does
        ' nothing.
        disposedValue = True
    End Sub
    Dim disposedValue As Boolean
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
