' Keeps an observable, editable list of optional fields in one of three modes: the global list of
' common fields, the list of site fields, or the fields assigned to one Site through a join table.
' Edits are staged in two dictionaries that map each added or removed field to its data row. Save
' writes them in one database transaction, AcceptChanges then clears the staging, and Refresh
' reloads from the data layer. Static data-layer events and a repeating timer keep the list in
' step with changes made elsewhere, so each handler updates both the visible items and the staging
' dictionaries. For a Site list, each save also records assign and unassign system transactions,
' which are kept until the save is accepted or rejected.
Imports System.Threading
Imports System.Security
Imports System.Data.SqlClient
Imports System.Text
Imports System.Timers
Imports System.Data.Common
Imports System.ComponentModel

Public Class OptionalFieldList
    Inherits HelperClasses.MTObservableCollection(Of OptionalField)

    ''' <summary>
    ''' Fields staged for addition, each with the join row that links it to the parent Site; only
    ''' Add fills it, and only for a Site list.
    ''' </summary>
    Dim addedOptFieldRows As New Dictionary(Of OptionalField, DataRow)
    ''' <summary>
    ''' Fields staged for removal, each with the row to delete. For a Site list this is the join
    ''' row; otherwise it is the field's own row from the common or site table, as found in Remove.
    ''' </summary>
    Dim deletedOptFieldRows As New Dictionary(Of OptionalField, DataRow)
    Private _parent As Site = Nothing
    Private _isGlobalList As Boolean = False
    ''' <summary>
    ''' Highest row version read from the data layer at construction and on each Refresh; it is
    ''' passed to each field's CheckForChanges so the field can compare itself against newer
    ''' database revisions.
    ''' </summary>
    Private _maxRowVersion As Int64
    Private _refreshTimer As System.Timers.Timer
    ''' <summary>
    ''' System transactions saved within the same database transaction as the join rows; cleared at
    ''' the start of each Site save and after accept or reject.
    ''' </summary>
    Private _systemTransactions As New SystemTransactionList
    ''' <summary>
    ''' Kept between save attempts, so a failed and retried save reuses the same unassign record
    ''' instead of building a second one; only AcceptChanges or RejectChanges set it back to
    ''' Nothing.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction
    Private _addedSystemTransaction As SystemTransaction

    ''' <summary>
    ''' Indicates if this is the global list of common optional fields
    ''' </summary>
    Public ReadOnly Property IsGlobalList As Boolean
        Get
            Return _isGlobalList
        End Get
    End Property
    ''' <summary>
    ''' Indicates if this list of optional fields contains modified entries or not
    ''' </summary>
    Public ReadOnly Property WasModified As Boolean
        Get
            ' Stops at the first modified field. The staging dictionaries are checked only when no
            ' field reports a change, so a list with only pending additions or removals still
            ' counts as modified.
            Dim result As Boolean = False
            For Each currentOptField In Items
                If currentOptField.WasModified Then
                    result = True
                    Exit For
                End If
            Next
            If result = False Then
                result = addedOptFieldRows.Count > 0 Or deletedOptFieldRows.Count > 0
            End If
            Return result
        End Get
    End Property

    Public ReadOnly Property Parent As Site
        Get
            Return _parent
        End Get
    End Property

    Private ReadOnly Property RefreshTimer As System.Timers.Timer
        Get
            ' Created on first use so the Elapsed handler is attached exactly once; the interval
            ' comes from ApplicationSettings.RefreshTime at creation and is reread after each
            ' tick.
            If IsNothing(_refreshTimer) Then
                _refreshTimer = New System.Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Hidden so that a list is always built from a set of fields or from a Site.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds a global or site field list from fields already loaded. The row version is read
    ''' before the handlers are attached and the timer is started. Each starting field gets the
    ''' rejection handler, so a rejected field leaves the list. VB picks the OptionalFieldRemoved
    ''' overload whose parameters match each event's delegate.
    ''' </summary>
    Protected Friend Sub New(ByVal optionalFields As IEnumerable(Of OptionalField), Optional ByVal isGlobalList As Boolean = False)
        MyBase.New(optionalFields)
        _isGlobalList = isGlobalList

        If isGlobalList Then
            _maxRowVersion = DAL.CommonOptionalField.GetMaxRowVersion()
            AddHandler DAL.CommonOptionalField.OptionalFieldDeleted, AddressOf OptionalFieldRemoved
            AddHandler DAL.CommonOptionalField.OptionalFieldAdded, AddressOf OptionalFieldAdded
        Else
            _maxRowVersion = DAL.SiteOptionalField.GetMaxRowVersion

            AddHandler DAL.SiteOptionalField.SiteOptionalFieldDeleted, AddressOf OptionalFieldRemoved
            AddHandler DAL.SiteOptionalField.SiteOptionalFieldAdded, AddressOf OptionalFieldAdded
        End If

        RefreshTimer.Start()

        For Each currentOptField In Items
            AddHandler currentOptField.OptionalFieldRejected, AddressOf OptionalFieldRejected
        Next

    End Sub

    ''' <summary>
    ''' Builds the list of fields assigned to a Site from its join rows. It listens to join-table
    ''' events rather than field events, and leaves _maxRowVersion unset because Refresh for a Site
    ''' list goes through the join table instead.
    ''' </summary>
    Protected Friend Sub New(ByVal site As Site)
        MyBase.New(DAL.JoinSiteOptionalFields.GetSiteOptionalFields(site))
        _parent = site
        _isGlobalList = False

        AddHandler DAL.JoinSiteOptionalFields.OptionalFieldSiteRemoved, AddressOf OptionalFieldSiteRemoved
        AddHandler DAL.JoinSiteOptionalFields.OptionalFieldSiteAdded, AddressOf OptionalFieldSiteAdded

        For Each currentOptField In Items
            AddHandler currentOptField.OptionalFieldRejected, AddressOf OptionalFieldRejected
        Next

        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Public entry point that owns the connection and the transaction. The role check and
    ''' validation both run here before any connection is opened, and Save(transaction) repeats
    ''' them. When DatabaseState.CanConnect is false, nothing is written and no error is raised.
    ''' </summary>
    Public Sub Save()
        If _isGlobalList Then
            ' The global list needs both the Master and the Edit-OptionalFields roles.
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
                Throw New SecurityException()
            End If
        Else
            ' AndAlso binds tighter than OrElse, so this reads as (neither Master nor
            ' Administrator) OrElse not Edit-OptionalFields. The caller therefore needs
            ' Edit-OptionalFields plus either Master or Administrator: an Administrator with
            ' Edit-OptionalFields passes, while a Master without it is refused.
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
                Throw New SecurityException()
            End If
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        Dim success As Boolean = False
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            Try
                Using databaseConnection As DbConnection = DAL.Common.GetNewConnection
                    databaseConnection.Open()
                    Using databaseTransaction = databaseConnection.BeginTransaction()
                        Try
                            Save(databaseTransaction)
                            databaseTransaction.Commit()
                            success = True
                        Catch ex As DBConcurrencyException
                            databaseTransaction.Rollback()
                            Throw New ValvivioConcurrencyException()
                        Catch ex As SqlException
                            databaseTransaction.Rollback()
                            ' SQL Server error numbers 2627 and 2601 report duplicate keys, and
                            ' 547 reports a constraint conflict; these are surfaced as concurrency
                            ' errors. Any other SQL error is logged and wrapped with a localized
                            ' message.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException()
                            End If
                            ErrorManagement.LogError(ex.ToString)
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        Catch ex As Exception
                            ' Logs the exception text and its stack trace, each followed by a line
                            ' break, before rolling back and rethrowing.
                            ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            databaseTransaction.Rollback()
                            Throw New Exception(Utils.GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlException
                ' Reached for SqlExceptions raised outside the inner block, such as while opening
                ' the connection or starting the transaction. It logs, flags the database as
                ' unreachable so later saves and refreshes skip it, and returns without raising,
                ' which leaves the staged changes in place.
                ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                DAL.DbExtensions.DatabaseState.CanConnect = False
                Exit Sub
            End Try
        End If
        ' AcceptChanges runs only after the commit, so staging and history records are cleared
        ' only once the data is stored; Refresh then reloads without keeping local edits.
        If success Then
            AcceptChanges()
            Refresh()
        End If
    End Sub

    ''' <summary>
    ''' Writes staged changes inside the caller's transaction without committing. For a list without
    ''' a parent, the fields staged for removal are marked deleted first, then every current item
    ''' saves itself, and then the deleted fields save. For a Site list, join rows and history
    ''' records are written instead.
    ''' </summary>
    Friend Sub Save(ByVal transaction As System.Data.Common.DbTransaction)
        If _isGlobalList Then
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
                Throw New SecurityException()
            End If
        Else
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
                Throw New SecurityException()
            End If
        End If

        Dim validationErrors As New List(Of ValvivioValidationError)
        If Not Validate(validationErrors) Then
            Throw New ValvivioValidationException(validationErrors)
        End If

        If IsNothing(_parent) Then
            For Each currentOptionalField In deletedOptFieldRows.Keys
                currentOptionalField.Delete()
            Next

            For Each currentOptionalField In Me.Items
                currentOptionalField.Save(transaction)
            Next

            For Each currentOptionalField In deletedOptFieldRows.Keys
                currentOptionalField.Save(transaction)
            Next

        Else
            'First reject the added system transaction
            If Not IsNothing(_addedSystemTransaction) Then
                ' A record kept from an earlier attempt is rejected here to drop its pending
                ' state; because the field stays set, the block below reuses that record rather
                ' than creating a new one.
                _addedSystemTransaction.RejectChanges()
            End If

            'Initialize transaction object
            _systemTransactions.Clear()

            Dim sysTransactionItemList As New List(Of OptionalField)

            'First check for deleted optional fields
            If deletedOptFieldRows.Count > 0 Then
                Dim sysTransactionText As New StringBuilder
                ' The header plus one line per field, taken from each field's ToString, becomes
                ' the text of the unassign history record. For example, two removed fields give
                ' the header followed by two lines.
                sysTransactionText.Append(String.Format("Site ({0}) was unassigned optional field(s):{1}", _parent, Environment.NewLine))

                For Each kvp As KeyValuePair(Of OptionalField, DataRow) In deletedOptFieldRows
                    sysTransactionItemList.Add(kvp.Key)
                    sysTransactionText.AppendLine(kvp.Key.ToString)
                    ' Marks each join row deleted, so the batch save below can write the whole set
                    ' of rows at once.
                    DAL.JoinSiteOptionalFields.Delete(kvp.Value)
                Next
                ' The history record lists the parent Site first, then the affected fields.
                If IsNothing(_deletedSystemTransaction) Then
                    Dim itemList As New List(Of Object)
                    itemList.Add(_parent)
                    itemList.AddRange(sysTransactionItemList)
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Unassigned,
                                                                        itemList,
                                                                        Nothing,
                                                                        _parent,
                                                                        sysTransactionText.ToString,
                                                                        "")
                End If
                ' Emptied so the assign block below collects only the added fields.
                sysTransactionItemList.Clear()
                'Save the deleted rows 
                DAL.JoinSiteOptionalFields.Save(deletedOptFieldRows.Values.ToArray, transaction)
            End If

            'Then save the added rows
            If addedOptFieldRows.Count > 0 Then

                Dim sysTransactionText As New StringBuilder
                sysTransactionText.Append(String.Format("Site ({0}) was assigned optional field(s):{1}", _parent, Environment.NewLine))

                For Each kvp As KeyValuePair(Of OptionalField, DataRow) In addedOptFieldRows
                    sysTransactionItemList.Add(kvp.Key)
                    sysTransactionText.AppendLine(kvp.Key.ToString)
                    ' Adds each join row to the data layer's table so the batch save can insert
                    ' it.
                    DAL.JoinSiteOptionalFields.Add(kvp.Value)
                Next

                If IsNothing(_addedSystemTransaction) Then
                    Dim itemList As New List(Of Object)
                    itemList.Add(_parent)
                    itemList.AddRange(sysTransactionItemList)
                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Assigned,
                                                                            itemList,
                                                                            Nothing,
                                                                            _parent,
                                                                            sysTransactionText.ToString,
                                                                            "")
                End If
                sysTransactionItemList.Clear()
                DAL.JoinSiteOptionalFields.Save(addedOptFieldRows.Values.ToArray, transaction)

                'when there are changes in system transactions
                'We should save them in current transaction
                _systemTransactions.Add(_addedSystemTransaction)
            End If

            'Finally save the system transactions
            If Not IsNothing(_deletedSystemTransaction) Then
                ' The unassign record is saved on its own, while the assign record goes through
                ' _systemTransactions; both use the caller's transaction, so they roll back
                ' together with the join rows.
                _deletedSystemTransaction.Save(transaction)
            End If

            _systemTransactions.Save(transaction)

        End If
    End Sub

    ''' <summary>
    ''' Commits staged state in memory after a successful database commit. A list without a parent
    ''' cleans up references to its deleted rows in the common or site table, then accepts each
    ''' current field and each deleted field. A Site list accepts its join rows and raises added
    ''' events. Both paths then drop the history records and clear the staging dictionaries, so the
    ''' next save starts empty.
    ''' </summary>
    Friend Sub AcceptChanges()
        If IsNothing(_parent) Then
            Dim deletedOptFields = deletedOptFieldRows.Keys.ToArray
            If _isGlobalList Then
                If deletedOptFieldRows.Count > 0 Then
                    DAL.CommonOptionalField.CleanUpReferences(deletedOptFieldRows.Values.ToArray)
                End If
                For Each currentOptionalField In Items
                    currentOptionalField.AcceptChanges()
                Next
                For Each optionalField In deletedOptFields
                    optionalField.AcceptChanges()
                Next
            Else
                If deletedOptFieldRows.Count > 0 Then
                    DAL.SiteOptionalField.CleanUpReferences(deletedOptFieldRows.Values.ToArray)
                End If
                For Each currentOptionalField In Items
                    currentOptionalField.AcceptChanges()
                Next
                For Each optionalField In deletedOptFields
                    optionalField.AcceptChanges()
                Next
            End If
            If deletedOptFieldRows.Count > 0 Then
                ' The current principal's cached optional fields are reloaded only when something
                ' was deleted.
                CType(Thread.CurrentPrincipal, ValvivioPrincipal).RefreshOptionalFields()
            End If
        Else
            'When deleting from a parent, there is nothing to do each child.. the JoinSiteOptionalField has been removed from the list when the item was deleted

            If deletedOptFieldRows.Count > 0 Then
                DAL.JoinSiteOptionalFields.AcceptChanges(deletedOptFieldRows.Values.ToArray)
            End If
            If addedOptFieldRows.Count > 0 Then
                ' Events for the added join rows are raised only after those rows were accepted.
                DAL.JoinSiteOptionalFields.AcceptChanges(addedOptFieldRows.Values.ToArray)
                'Raise events
                DAL.JoinSiteOptionalFields.RaiseEventsForRowsAdded(addedOptFieldRows.Values.ToArray)
            End If
        End If

        If Not IsNothing(_deletedSystemTransaction) Then
            _deletedSystemTransaction.AcceptChanges()
            'Set to nothing so when transaction is complete, the save action can occur
            _deletedSystemTransaction = Nothing
        End If

        If Not IsNothing(_systemTransactions) Then
            _systemTransactions.AcceptChanges()
            _systemTransactions.Clear()
        End If

        'Set to nothing so the next save creates a new assigned record
        _addedSystemTransaction = Nothing

        addedOptFieldRows.Clear()
        deletedOptFieldRows.Clear()
    End Sub

    ''' <summary>
    ''' Reloads from the data layer when the database is reachable. With keepChanges, the IDs of
    ''' fields with local edits are collected and passed to Populate along with the flag; otherwise
    ''' the list passed is empty. The row version is read before Populate, and each field then
    ''' checks itself against it. A Site list repopulates its join rows for the parent ID instead.
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False)
        If DAL.DbExtensions.DatabaseState.CanConnect Then
            If IsNothing(_parent) Then
                Dim modifiedOptFieldIDs As New List(Of Guid)

                If keepChanges Then
                    For Each currentEntry In Me.Items
                        If currentEntry.WasModified Then
                            modifiedOptFieldIDs.Add(currentEntry.ID)
                        End If
                    Next
                End If
                If IsGlobalList Then
                    _maxRowVersion = DAL.CommonOptionalField.GetMaxRowVersion()
                    DAL.CommonOptionalField.Populate(keepChanges, modifiedOptFieldIDs)
                Else
                    _maxRowVersion = DAL.SiteOptionalField.GetMaxRowVersion
                    DAL.SiteOptionalField.Populate(keepChanges, modifiedOptFieldIDs)
                End If

                'Update the object if a new revision was found but not accepted by the user or no longer exists
                For Each currentOptionalField In Me.Items
                    currentOptionalField.CheckForChanges(_maxRowVersion)
                Next
            Else
                DAL.JoinSiteOptionalFields.Populate(_parent.ID, keepChanges, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Collects errors from every field into the given list, creating one when none is passed, and
    ''' returns true only when that list is empty afterwards. A caller-supplied list that already
    ''' holds errors makes the result false even if every field is valid.
    ''' </summary>
    Public Function Validate(Optional ByVal validationErrors As List(Of ValvivioValidationError) = Nothing) As Boolean
        If validationErrors Is Nothing Then
            validationErrors = New List(Of ValvivioValidationError)
        End If
        For Each currentOptionalField In Items
            currentOptionalField.Validate(validationErrors)
        Next
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Undoes staged edits in memory. Pending additions are rejected and removed, and pending
    ''' removals are put back with MyBase.Add so they are not staged again. Every item then rejects
    ''' its own edits. The history records and the staging dictionaries are cleared as in
    ''' AcceptChanges.
    ''' </summary>
    Public Sub RejectChanges()
        'The added optional fields should be rejected and therefore removed from the list
        For Each currentOptionalfield In addedOptFieldRows.Keys
            currentOptionalfield.RejectChanges()
            MyBase.Remove(currentOptionalfield)
        Next

        'The removed optional fields should be added back to the list
        If Not IsNothing(_parent) Then
            For Each currentOptionalfield In deletedOptFieldRows.Keys
                MyBase.Add(currentOptionalfield)
            Next
        Else
            For Each currentOptionalfield In deletedOptFieldRows.Keys
                MyBase.Add(currentOptionalfield)
            Next
        End If

        ' Iterates over a copy, so items removed during the loop (for example through the
        ' OptionalFieldRejected handler) don't disturb the enumeration.
        For Each optionalField In Items.ToArray
            optionalField.RejectChanges()
        Next

        If Not IsNothing(_deletedSystemTransaction) Then
            _deletedSystemTransaction.RejectChanges()
            'Set to nothing so when transaction is complete, the save action can occur
            _deletedSystemTransaction = Nothing
        End If

        If Not IsNothing(_systemTransactions) Then
            _systemTransactions.RejectChanges()
            _systemTransactions.Clear()
        End If
        _addedSystemTransaction = Nothing

        addedOptFieldRows.Clear()
        deletedOptFieldRows.Clear()
    End Sub

    ''' <summary>
    ''' Linear search that calls each field's Equals with the Guid; returns Nothing when no item
    ''' matches.
    ''' </summary>
    Public Function FirstOrDefault(ByVal id As Guid) As OptionalField
        For Each currentOptionalField In Items
            If currentOptionalField.Equals(id) Then
                Return currentOptionalField
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Needs Add-OptionalFields under the same role rules as Save. The new field goes through Add,
    ''' so a Site list stages it as an addition.
    ''' </summary>
    Public Function Create() As OptionalField
        If _isGlobalList = True Then
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-OptionalFields") Then
                Throw New SecurityException()
            End If
        Else
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-OptionalFields") Then
                Throw New SecurityException()
            End If
        End If

        ' The default name uses the count before adding. With three items, the new field is named
        ' with the localized OptionalField text followed by " # 4".
        Dim newOptionalField As New OptionalField(String.Format("{0} # {1}", Utils.GetResource("OptionalField"), Me.Count + 1), _isGlobalList)
        Me.Add(newOptionalField)

        Return newOptionalField
    End Function

    ''' <summary>
    ''' Throws if Contains already finds the field. For a Site list, re-adding a field that is
    ''' staged for removal just cancels that removal; otherwise the existing join row is reused or a
    ''' new one is created, and it is staged as an addition. Lists without a parent stage nothing
    ''' here.
    ''' </summary>
    Public Sub Add(ByVal item As OptionalField)
        If Contains(item) Then
            Throw New ArgumentException("This optional field already exists")
        End If

        If Not IsNothing(_parent) Then
            If deletedOptFieldRows.ContainsKey(item) Then
                deletedOptFieldRows.Remove(item)
            Else
                Dim row = DAL.JoinSiteOptionalFields.Find(_parent.ID, item.ID)
                If row Is Nothing Then
                    row = DAL.JoinSiteOptionalFields.Create(_parent.ID, item.ID)
                End If
                addedOptFieldRows.Add(item, row)
            End If
        End If
        ' Subscribing here lets a field that rejects its own changes take itself out of the list.
        AddHandler item.OptionalFieldRejected, AddressOf OptionalFieldRejected
        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Needs Delete-OptionalFields under the same role rules as Save, and returns False when the
    ''' item is absent. For a Site list, removing a field staged for addition only cancels that
    ''' addition; otherwise its join row, if found, is staged for deletion. Other lists look up the
    ''' field's row in the common table first, then in the site table. A field whose row isn't found
    ''' is still removed from the list but is not staged.
    ''' </summary>
    Public Overloads Function Remove(ByVal item As OptionalField) As Boolean
        If _isGlobalList = True Then
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-OptionalFields") Then
                Throw New SecurityException()
            End If
        Else
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-OptionalFields") Then
                Throw New SecurityException()
            End If
        End If

        If Not Me.Contains(item) Then
            Return False
        Else
            If Not IsNothing(_parent) Then
                If addedOptFieldRows.ContainsKey(item) Then
                    addedOptFieldRows.Remove(item)
                Else
                    If Not deletedOptFieldRows.ContainsKey(item) Then
                        Dim row = DAL.JoinSiteOptionalFields.Find(_parent.ID, item.ID)
                        If Not row Is Nothing Then
                            deletedOptFieldRows.Add(item, row)
                        End If
                    End If
                End If
            Else
                If Not deletedOptFieldRows.ContainsKey(item) Then
                    Dim row = DAL.CommonOptionalField.Find(item.ID)
                    If row Is Nothing Then
                        row = DAL.SiteOptionalField.Find(item.ID)
                    End If
                    If Not row Is Nothing Then
                        deletedOptFieldRows.Add(item, row)
                    End If
                End If
            End If
            Return MyBase.Remove(item)
        End If
    End Function

    ''' <summary>
    ''' Stages deletion of every item while leaving the items in the list. For a Site parent, each
    ''' join row is marked deleted and recorded for a later Save; otherwise each field marks itself
    ''' deleted.
    ''' </summary>
    Friend Sub Delete()
        If Not IsNothing(_parent) AndAlso TypeOf _parent Is Site Then

            For Each curOptionalField In Items
                Dim row = DAL.JoinSiteOptionalFields.Find(_parent.ID, curOptionalField.ID)
                DAL.JoinSiteOptionalFields.Delete(row)
                deletedOptFieldRows.Add(curOptionalField, row)
            Next
        Else
            For Each curOptionalField In Items
                curOptionalField.Delete()
            Next
        End If
    End Sub

    ''' <summary>
    ''' Passes through to the data layer's table of common fields, independent of this list's
    ''' contents.
    ''' </summary>
    Public Function GetCommonOptionalFields() As DataTable
        Return DAL.CommonOptionalField.GetCommonOptionalFields
    End Function

    ''' <summary>
    ''' Runs on each timer tick, on a thread-pool thread as with any System.Timers.Timer, and
    ''' refreshes while keeping local edits. The interval is reread so a changed RefreshTime applies
    ''' from the next tick.
    ''' </summary>
    Private Sub AutoRefresh(sender As System.Object, e As System.Timers.ElapsedEventArgs)
        Refresh(True)
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

    ''' <summary>
    ''' Wraps the new row in an OptionalField and adds it through MyBase.Add, which bypasses the
    ''' duplicate check and staging in Add because the row already exists in the database.
    ''' </summary>
    Private Sub OptionalFieldAdded(ByVal row As DataRow, e As EventArgs)
        MyBase.Add(New OptionalField(row))
    End Sub

    ''' <summary>
    ''' Handles a deletion reported by ID. A field still in the list loses any staged addition and
    ''' is removed. A field already removed locally is dropped from the deleted staging, since there
    ''' is nothing left for Save to delete.
    ''' </summary>
    Private Sub OptionalFieldRemoved(ByVal sender As Guid, ByVal e As EventArgs)
        Dim itemIndex As Integer = (From mrItem In Items Select mrItem).ToList.FindIndex(Function(x) x.ID.Equals(sender))
        If itemIndex >= 0 And itemIndex < Items.Count Then
            Dim deletedItem = Items.Item(itemIndex)
            If itemIndex >= 0 Then

                If addedOptFieldRows.ContainsKey(deletedItem) Then
                    addedOptFieldRows.Remove(deletedItem)
                End If
                RemoveAt(itemIndex)
            End If
        ElseIf itemIndex < 0 Then
            Dim matchItem = (From optField In deletedOptFieldRows.Keys Where optField.ID.Equals(sender)).FirstOrDefault
            If Not matchItem Is Nothing Then
                If deletedOptFieldRows.ContainsKey(matchItem) Then
                    deletedOptFieldRows.Remove(matchItem)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same steps as the Guid overload, but the ID is read from the row's ID column.
    ''' </summary>
    Private Sub OptionalFieldRemoved(ByVal sender As DataRow, ByVal e As EventArgs)
        Dim itemIndex As Integer = (From mrItem In Items Select mrItem).ToList.FindIndex(Function(x) x.ID.Equals(sender("ID")))
        If itemIndex >= 0 And itemIndex < Items.Count Then
            Dim deletedItem = Items.Item(itemIndex)

            If addedOptFieldRows.ContainsKey(deletedItem) Then
                addedOptFieldRows.Remove(deletedItem)
            End If
            RemoveAt(itemIndex)
        ElseIf itemIndex < 0 Then
            Dim matchItem = (From optField In deletedOptFieldRows.Keys Where optField.ID.Equals(sender("ID"))).FirstOrDefault
            If Not matchItem Is Nothing Then
                If deletedOptFieldRows.ContainsKey(matchItem) Then
                    deletedOptFieldRows.Remove(matchItem)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Reacts only to join rows of this list's parent Site and ignores other sites. A field still
    ''' listed loses any staged addition and is removed; a field already staged for removal is
    ''' unstaged.
    ''' </summary>
    Private Sub OptionalFieldSiteRemoved(ByVal parentID As Guid, ByVal OptFieldID As Guid)

        If Not IsNothing(_parent) AndAlso parentID.Equals(_parent.ID) Then
            Dim removedOptionalField = (From optField In Me Where optField.ID.Equals(OptFieldID)).FirstOrDefault
            If Not removedOptionalField Is Nothing Then
                If addedOptFieldRows.ContainsKey(removedOptionalField) Then
                    addedOptFieldRows.Remove(removedOptionalField)
                End If
                MyBase.Remove(removedOptionalField)
            Else
                removedOptionalField = (From optField In deletedOptFieldRows.Keys Where optField.ID.Equals(OptFieldID)).FirstOrDefault
                If Not removedOptionalField Is Nothing AndAlso deletedOptFieldRows.ContainsKey(removedOptionalField) Then
                    deletedOptFieldRows.Remove(removedOptionalField)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Handles another source assigning a field to this Site, taking the field from
    ''' ApplicationSettings.SiteOptionalFields. Any staged addition or removal for it is dropped,
    ''' and its row's local changes are rejected. The field is then added with MyBase.Add if it is
    ''' not yet listed. A field not found in the settings list is ignored.
    ''' </summary>
    Private Sub OptionalFieldSiteAdded(ByVal parentID As Guid, ByVal OptFieldID As Guid)
        If Not IsNothing(_parent) AndAlso parentID.Equals(_parent.ID) Then
            If Not IsNothing(_parent) AndAlso TypeOf _parent Is Site Then
                Dim optionalField = (From sField In ApplicationSettings.SiteOptionalFields Where sField.ID.Equals(OptFieldID)).FirstOrDefault
                If Not optionalField Is Nothing Then
                    If addedOptFieldRows.ContainsKey(optionalField) Then
                        ' Only rows that are not detached have their changes rejected before the
                        ' entry is dropped.
                        If addedOptFieldRows(optionalField).RowState <> DataRowState.Detached Then
                            addedOptFieldRows(optionalField).RejectChanges()
                        End If
                        addedOptFieldRows.Remove(optionalField)
                    ElseIf deletedOptFieldRows.ContainsKey(optionalField) Then
                        If deletedOptFieldRows(optionalField).RowState <> DataRowState.Detached Then
                            deletedOptFieldRows(optionalField).RejectChanges()
                        End If
                        deletedOptFieldRows.Remove(optionalField)
                    End If
                    If Not Items.Contains(optionalField) Then
                        MyBase.Add(optionalField)
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes a field that raised OptionalFieldRejected through MyBase.Remove, so no role check or
    ''' deletion staging applies.
    ''' </summary>
    Private Sub OptionalFieldRejected(item As OptionalField)
        MyBase.Remove(item)
    End Sub


End Class
