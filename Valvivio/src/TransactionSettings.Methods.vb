' Implements the lifecycle of a site's transaction settings: construction, validation, a
' transactional save, delete, reload from the database and rollback of local edits. The object
' wraps one DAL row plus six child parts: device transactions, logging filter, response
' instruction, actions, escalations and view filters. Each lifecycle method fans out to whichever
' of those children are loaded and skips the ones still Nothing. The private _wasModified flag is
' set by the change handlers at the bottom and cleared by AcceptChanges, RejectChanges and
' Refresh, while the Refreshing flag keeps reloads from setting it. A shared DAL event can swap in
' a deleted copy of the row, which Save, RefreshChildren and CheckForChanges then consult through
' ModifiedRowDeleted.
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Collections.Specialized
Imports System.Security
Imports System.Threading

Partial Public Class TransactionSettings
    Inherits UniqueBase

#Region " Constructors "

    ''' <summary>
    ''' Create a new instance by loading the settings from the Database
    ''' </summary>
    ''' <param name="row">The System.Data.DataRow containing the persisted data</param>
    ''' <param name="parentSite">The Site that contains the Setting Data</param>
    Protected Friend Sub New(row As DataRow, ByVal parentSite As Site)
        ' Builds on a row already loaded from the database; unlike the other constructor, no
        ' children are created here, so each is loaded on the first read of its property.
        MyBase.New(row, parentSite)
        Parent = parentSite
        Parent = parentSite

        ' The object's own property changes go through the same handler as the children's, so any
        ' setter call outside a refresh marks the settings modified.
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        ' The DAL event is shared, so every instance listens and ModifiedRowDeletedEventHandler
        ' picks out the row by ID.
        AddHandler DAL.TransactionSettings.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    ''' <summary>
    ''' Create a new instance of new settings
    ''' </summary>
    ''' <param name="parentSite">The Site that contains the Settings</param>
    Protected Friend Sub New(ByVal parentSite As Site, Optional ByVal settingName As String = Nothing)
        ' Starts from a fresh DAL row that is not yet in the table; Save adds it there while IsNew
        ' holds.
        MyBase.New(DAL.TransactionSettings.Create, parentSite)
        _row("Site_ID") = parentSite.ID

        ' The default name is the EventSettings resource text followed by the next count, so a
        ' site holding 3 settings gives " # 4" after that text. The Name setter validates, so a
        ' supplied name longer than 50 characters throws here.
        If String.IsNullOrWhiteSpace(settingName) Then
            Name = String.Format("{0} # {1}", GetResource("EventSettings"), parentSite.TransactionSettings.Count + 1)
        Else
            Name = settingName
        End If
        _row("Active") = True

        ' Children are created eagerly for a new instance, so they start empty, owned by this
        ' object and hooked to the change handlers before any edit.
        _actions = New EventActionList(Me)
        AddHandler _actions.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _actions.ItemChanged, AddressOf ItemHasChanged

        _viewFilters = New ViewFilterList(Me)
        AddHandler _viewFilters.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _viewFilters.ItemChanged, AddressOf ItemHasChanged

        _escalations = New EscalationList(Me)
        AddHandler _escalations.CollectionChanged, AddressOf CollectionHasChanged
        AddHandler _escalations.ChildCollectionChanged, AddressOf ChildCollectionHasChanged
        AddHandler _escalations.ItemChanged, AddressOf ItemHasChanged

        _deviceTransactions = New DeviceTransactionList(Me)
        AddHandler _deviceTransactions.CollectionChanged, AddressOf CollectionHasChanged

        _responseInstruction = New ResponseInstruction(Me)
        AddHandler _responseInstruction.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler _responseInstruction.ItemChanged, AddressOf ItemHasChanged

        _loggingFilter = New LoggingFilter(Me)
        AddHandler _loggingFilter.PropertyChanged, AddressOf PropertyHasChanged
        AddHandler _loggingFilter.ItemChanged, AddressOf ItemHasChanged

        ' A new instance counts as modified from the start; the own-property handler is attached
        ' only after the Name and Active writes above, so those writes alone would not set the
        ' flag.
        _wasModified = True
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.TransactionSettings.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub


#End Region

    ''' <summary>
    ''' Determines whether this instance and all child objects, are 
    ''' in a valid state to be persisted to the data store
    ''' </summary>
    ''' <param name="validationErrors">A List of ValidationErrors to add errors to or to read 'Errors' from</param>
    ''' <returns>True if this instance and all children are valid, false otherwise</returns>
    Public Overrides Function Validate(ByVal validationErrors As List(Of ValvivioValidationError)) As Boolean
        ' The caller's list is reused and emptied, so it holds only this run's errors; when
        ' Nothing is passed, errors go into a local list and only the return value reports them.
        If validationErrors IsNot Nothing Then
            validationErrors.Clear()
        Else
            validationErrors = New List(Of ValvivioValidationError)
        End If

        ' Validate the parent instance
        MyBase.Validate(validationErrors)

        ' Only children already loaded or created are validated; a child that was never read is
        ' skipped.
        If _deviceTransactions IsNot Nothing Then
            For Each currentTransaction In _deviceTransactions
                currentTransaction.Validate(validationErrors)
            Next
        End If

        If _loggingFilter IsNot Nothing Then _loggingFilter.Validate(validationErrors)

        If _responseInstruction IsNot Nothing Then _responseInstruction.Validate(validationErrors)

        If _actions IsNot Nothing Then
            For Each currentAction In Actions
                currentAction.Validate(validationErrors)
            Next
        End If

        If _escalations IsNot Nothing Then
            For Each currentEscalation In Me.Escalations
                currentEscalation.Validate(validationErrors)
            Next
        End If

        If _viewFilters IsNot Nothing Then
            For Each currentFilter In Me.ViewFilters
                currentFilter.Validate(validationErrors)
            Next
        End If

        ' We are valid if we have no Validation Errors
        Return validationErrors.Count = 0
    End Function

    ''' <summary>
    ''' Requires the Edit-EventSettings role and a valid state, then writes the row and every loaded
    ''' child in one database transaction, so a failure in any write rolls all of them back. The
    ''' audit record is built from the property history inside the same transaction. When the
    ''' database is marked unreachable, nothing is written and the call returns without error.
    ''' </summary>
    Public Sub Save()

        If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-EventSettings") = False Then
            Throw New SecurityException
        End If

        ' Validate first
        If Not Validate(_validationErrors) Then
            Throw New ValvivioValidationException(_validationErrors)
        End If

        ' The audit type follows the row state: Detached or Added (a retry after a failed
        ' first save) is Created, Deleted is Deleted, anything else is Updated.
        Dim systemTransactionType As SystemTransactionType = Nothing
        If _row.RowState = DataRowState.Detached OrElse _row.RowState = DataRowState.Added Then
            systemTransactionType = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            systemTransactionType = SystemTransactionType.Deleted
        Else
            systemTransactionType = SystemTransactionType.Updated
        End If

        ' A new row is added to the DAL table before it is saved, except when a delete event has
        ' already replaced it with another row.
        Dim isNewTransactionSetting As Boolean = (IsNew And (Not ModifiedRowDeleted))
        Dim saved As Boolean = False

        ' Pre-save hooks run before the connection opens; the logging filter's hook runs only when
        ' that filter has changes.
        MyBase.PreSave()
        If _loggingFilter IsNot Nothing AndAlso _loggingFilter.WasModified Then _loggingFilter.PreSave()

        If DatabaseState.CanConnect Then
            Try
                Using dbConnection As DbConnection = GetNewConnection()
                    dbConnection.Open()

                    Using transactionScope As DbTransaction = dbConnection.BeginTransaction()
                        Try
                            If isNewTransactionSetting Then DAL.TransactionSettings.Add(_row)
                            DAL.TransactionSettings.Save(_row, transactionScope)

                            If _deviceTransactions IsNot Nothing Then
                                _deviceTransactions.Save(transactionScope)
                            End If

                            If _loggingFilter IsNot Nothing Then _loggingFilter.Save(transactionScope)

                            If _responseInstruction IsNot Nothing Then _responseInstruction.Save(transactionScope)

                            If _actions IsNot Nothing Then _actions.Save(transactionScope)

                            If _escalations IsNot Nothing Then _escalations.Save(transactionScope)

                            If _viewFilters IsNot Nothing Then _viewFilters.Save(transactionScope)

                            ' An audit record left by an earlier save that never reached
                            ' AcceptChanges is rejected before a new one is built, so a retried
                            ' save does not carry both.
                            If _savedSystemTransaction IsNot Nothing Then
                                _savedSystemTransaction.RejectChanges()
                            End If

                            ' With pending property history and no pending delete, an audit record
                            ' of the computed type is built for this object and saved; a delete
                            ' recorded by Delete(False) takes precedence over the history.
                            If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
                                _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemTransactionType,
                                                                    New List(Of Object) From {Me},
                                                                    _propertyHistory,
                                                                    CType(Parent, Site),
                                                                    "",
                                                                    "")
                                _savedSystemTransaction.Save(transactionScope)
                            ElseIf _deletedSystemTransaction IsNot Nothing Then
                                ' Save in chunks so Property History is not consolidated if it is applied in the Sync Service.
                                _deletedSystemTransaction.Save(transactionScope)
                            End If

                            ' Commit comes only after every write; saved stays False on any
                            ' exception, so AcceptChanges and Refresh are skipped.
                            transactionScope.Commit()

                            saved = True

                        Catch ex As DBConcurrencyException
                            transactionScope.Rollback()
                            Throw New ValvivioConcurrencyException
                        Catch ex As SqlClient.SqlException
                            transactionScope.Rollback()
                            ' These three SQL Server error numbers are reported as a concurrency
                            ' conflict, the same as DBConcurrencyException; any other SQL error is
                            ' logged and wrapped in a generic save error.
                            If ex.Number = 2627 Or ex.Number = 2601 Or ex.Number = 547 Then
                                Throw New ValvivioConcurrencyException
                            Else
                                LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                                Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                            End If
                        Catch ex As Exception
                            LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                            transactionScope.Rollback()
                            Throw New Exception(GetResource("ErrorEncounteredSaving"), ex)
                        End Try
                    End Using
                End Using
            Catch ex As SqlClient.SqlException
                LogError(ex.ToString)
                DatabaseState.CanConnect = False
                Exit Sub
            End Try

            ' After a commit, local change tracking is cleared and the object is reloaded from the
            ' database with keepChanges False.
            If saved Then
                AcceptChanges()
                Refresh()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Deletes immediately: the children are asked to delete first, then the row is deleted and
    ''' saved in its own transaction. The child Delete calls run before the connection check, so
    ''' they happen even when the database is unreachable.
    ''' </summary>
    Protected Friend Overloads Overrides Sub Delete()
        Dim deleteSuccessful As Boolean = False

        If _deviceTransactions IsNot Nothing Then _deviceTransactions.Delete()
        If _responseInstruction IsNot Nothing Then _responseInstruction.Delete()
        If _loggingFilter IsNot Nothing Then _loggingFilter.Delete()
        If _escalations IsNot Nothing Then _escalations.Delete()
        If _actions IsNot Nothing Then _actions.Delete()
        If _viewFilters IsNot Nothing Then _viewFilters.Delete()

        If DatabaseState.CanConnect Then
            Using dbConnection As DbConnection = GetNewConnection()
                ' A failure to open marks the database unreachable and leaves without deleting the
                ' row, although the children have already been told to delete.
                Try
                    dbConnection.Open()

                Catch ex As Exception
                    LogError(ex.ToString)
                    DatabaseState.CanConnect = False
                    Exit Sub

                End Try

                Using transactionScope As DbTransaction = dbConnection.BeginTransaction()
                    Try
                        DAL.TransactionSettings.Delete(_row)
                        DAL.TransactionSettings.Save(_row, transactionScope)
                        transactionScope.Commit()
                        deleteSuccessful = True

                    Catch ex As DBConcurrencyException
                        transactionScope.Rollback()
                        Throw New ValvivioConcurrencyException

                    Catch ex As Exception
                        LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, ex.ToString, ex.StackTrace))
                        transactionScope.Rollback()
                        Throw ex

                    End Try
                End Using
            End Using

            ' Tracking is cleared only after a successful commit.
            If deleteSuccessful Then
                AcceptChanges()
            End If
        End If
    End Sub

    ''' <summary>
    ''' With True this is the immediate Delete; with False it only marks the children and the row
    ''' deleted and prepares the audit record, leaving Save to write both in one transaction.
    ''' </summary>
    Protected Friend Overloads Sub Delete(ByVal commitDeleteToDatabase As Boolean)
        If commitDeleteToDatabase Then
            Delete()

        Else
            If _deviceTransactions IsNot Nothing Then _deviceTransactions.Delete()
            If _responseInstruction IsNot Nothing Then _responseInstruction.Delete()
            If _loggingFilter IsNot Nothing Then _loggingFilter.Delete()
            If _escalations IsNot Nothing Then _escalations.Delete()
            If _actions IsNot Nothing Then _actions.Delete()
            If _viewFilters IsNot Nothing Then _viewFilters.Delete()

            ' Built only once, so repeated calls do not create a second Deleted record; Save
            ' writes it, and AcceptChanges or RejectChanges drops it.
            If _deletedSystemTransaction Is Nothing Then
                _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(SystemTransactionType.Deleted,
                                                                                    New List(Of Object) From {Me},
                                                                                    Nothing,
                                                                                    CType(Parent, Site),
                                                                                    String.Empty,
                                                                                    String.Empty)
            End If
            DAL.TransactionSettings.Delete(_row)
        End If
    End Sub

    ''' <summary>
    ''' Clears every form of pending change after a commit: the row and the loaded children, the
    ''' per-child ID lists, the property history and both audit records, which are accepted and then
    ''' released.
    ''' </summary>
    Protected Friend Sub AcceptChanges()
        DAL.TransactionSettings.AcceptChanges(_row)

        If _deviceTransactions IsNot Nothing Then _deviceTransactions.AcceptChanges()
        If _loggingFilter IsNot Nothing Then _loggingFilter.AcceptChanges()
        If _responseInstruction IsNot Nothing Then _responseInstruction.AcceptChanges()
        If _actions IsNot Nothing Then _actions.AcceptChanges()
        If _escalations IsNot Nothing Then _escalations.AcceptChanges()
        If _viewFilters IsNot Nothing Then _viewFilters.AcceptChanges()

        ' Checked against Nothing because the dictionary is created only on the first read of
        ' ChangedSettings; once created it always holds these six keys.
        If _changedSettings IsNot Nothing Then
            _changedSettings("DeviceTransactions").Clear()
            _changedSettings("LoggingFilter").Clear()
            _changedSettings("ResponseInstruction").Clear()
            _changedSettings("Actions").Clear()
            _changedSettings("Escalations").Clear()
            _changedSettings("ViewFilters").Clear()
        End If

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If

        ' Not modified 
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Loads the TransactionSettings And on to the current time
    ''' keeping any changes that match the current user
    ''' </summary>
    Public Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional ByVal modifiedIDs As List(Of Guid) = Nothing)
        ' Reloads only when the database is reachable; otherwise nothing changes, including
        ' WasModified.
        If DatabaseState.CanConnect Then
            ' Cache the original RowVersion because it gets updated in the LoadModifications
            Dim lastRowVersion As Long = OriginalRowVersion

            ' Keep modified values if necessary
            Dim originalModifiedValue As Boolean = _wasModified

            ' With keepChanges and pending edits, this object's ID is added once to the list of
            ' rows whose local changes the DAL keeps. For example, keepChanges True with a
            ' modified object and modifiedIDs Nothing gives a new list holding only ID.
            If keepChanges And WasModified Then
                If modifiedIDs Is Nothing Then
                    modifiedIDs = New List(Of Guid)
                    modifiedIDs.Add(ID)
                Else
                    If Not modifiedIDs.Contains(ID) Then
                        modifiedIDs.Add(ID)
                    End If
                End If
            End If

            ' Populates every setting of the parent site, not only this one.
            DAL.TransactionSettings.Populate(CType(Parent, Site).ID, keepChanges, modifiedIDs)

            ' If an update appears to have been lost in the DAL due to concurrency then 
            ' raise the property changed events so the grid is bound to the correct values.
            CheckForChanges(lastRowVersion)

            ' Refresh the children
            Refreshing = True
            ' Refreshing is raised so that change events from children during the reload do not
            ' mark this object modified.
            RefreshChildren(keepChanges)
            Refreshing = False

            ' With keepChanges, the flag goes back to its value from before the reload; otherwise
            ' a refresh leaves the object unmodified.
            If keepChanges Then
                _wasModified = originalModifiedValue
            Else
                _wasModified = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes each loaded child and passes the IDs of the items whose changes it should keep.
    ''' When a delete event has replaced this row and changes are kept, any child list with no
    ''' recorded IDs is filled with every current item ID, so all of that child's items keep their
    ''' local state.
    ''' </summary>
    Friend Sub RefreshChildren(Optional ByVal keepChanges As Boolean = False)

        If keepChanges And ModifiedRowDeleted Then
            If _deviceTransactions IsNot Nothing And ChangedSettings("DeviceTransactions").Count = 0 Then
                For Each currentTransaction In _deviceTransactions
                    ChangedSettings("DeviceTransactions").Add(currentTransaction.ID)
                Next
            End If
            If _loggingFilter IsNot Nothing And ChangedSettings("LoggingFilter").Count = 0 Then
                ChangedSettings("LoggingFilter").Add(_loggingFilter.ID)
            End If
            If _responseInstruction IsNot Nothing And ChangedSettings("ResponseInstruction").Count = 0 Then
                ChangedSettings("ResponseInstruction").Add(_responseInstruction.ID)
            End If
            If _actions IsNot Nothing And ChangedSettings("Actions").Count = 0 Then
                For Each currentAction In _actions
                    ChangedSettings("Actions").Add(currentAction.ID)
                Next
            End If
            If _escalations IsNot Nothing And ChangedSettings("Escalations").Count = 0 Then
                For Each currentEscalation In _escalations
                    ChangedSettings("Escalations").Add(currentEscalation.ID)
                Next
            End If
            If _viewFilters IsNot Nothing And ChangedSettings("ViewFilters").Count = 0 Then
                For Each currentFilter In _viewFilters
                    ChangedSettings("ViewFilters").Add(currentFilter.ID)
                Next
            End If
        End If

        ' Children that are still Nothing are skipped and load fresh on their first read.
        If _deviceTransactions IsNot Nothing Then _deviceTransactions.Refresh(keepChanges, ChangedSettings("DeviceTransactions"))
        If _loggingFilter IsNot Nothing Then _loggingFilter.Refresh(keepChanges, ChangedSettings("LoggingFilter"))
        If _responseInstruction IsNot Nothing Then _responseInstruction.Refresh(keepChanges, ChangedSettings("ResponseInstruction"))
        If _actions IsNot Nothing Then _actions.Refresh(keepChanges, ChangedSettings("Actions"))
        If _escalations IsNot Nothing Then _escalations.Refresh(keepChanges, ChangedSettings("Escalations"))
        If _viewFilters IsNot Nothing Then _viewFilters.Refresh(keepChanges, ChangedSettings("ViewFilters"))

    End Sub

    ''' <summary>
    ''' Called by Refresh with the row version from before the reload.
    ''' </summary>
    Protected Friend Overrides Sub CheckForChanges(ByVal maxRowVersion As Long)
        Dim originalModified As Boolean = _wasModified

        ' Unmodified settings whose row was replaced by a delete event are removed from the site's
        ' list; local edits keep the object in place.
        If Not WasModified And ModifiedRowDeleted Then
            ' This Tr Settings has been deleted, so remove from grid
            Dim index As Integer = CType(Parent, Site).TransactionSettings.IndexOf(Me)
            If index >= 0 Then
                CType(Parent, Site).TransactionSettings.RemoveAt(index)
                Exit Sub
            End If

        Else
            ' A version of 0 is treated as unsaved. A version higher than before the refresh means
            ' the reload brought newer data, so 12 after 10 raises the events and bound views show
            ' the new values.
            If OriginalRowVersion > 0 AndAlso OriginalRowVersion > maxRowVersion Then
                ' This TrSettings was changed in the Refresh and should be flagged
                RaisePropertyChangedEvents()
            End If

            ' Restores the flag because raising PropertyChanged runs PropertyHasChanged, which
            ' would otherwise mark the object modified.
            _wasModified = originalModified
        End If
    End Sub

    Public Overrides Sub RejectChanges()
        ' A Detached row was never added to the table, so listeners are told to drop the object
        ' instead of rebinding it.
        If _row.RowState = DataRowState.Detached Then
            RaiseEvent TransactionSettingsRejectedEvent(Me)
        Else
            MyBase.RejectChanges()

            ' After the base rollback, a row that was only Added becomes Detached and is dropped
            ' the same way; a row that survives has its properties re-raised.
            If _row.RowState = DataRowState.Detached Then
                RaiseEvent TransactionSettingsRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If

        ' Children are rolled back whichever event was raised above.
        If _deviceTransactions IsNot Nothing Then _deviceTransactions.RejectChanges()
        If _loggingFilter IsNot Nothing Then _loggingFilter.RejectChanges()
        If _responseInstruction IsNot Nothing Then _responseInstruction.RejectChanges()
        If _actions IsNot Nothing Then _actions.RejectChanges()
        If _escalations IsNot Nothing Then _escalations.RejectChanges()
        If _viewFilters IsNot Nothing Then _viewFilters.RejectChanges()

        _propertyHistory.Clear()

        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If

        ' Cleared last because the property events re-raised above set it through
        ' PropertyHasChanged.
        _wasModified = False
    End Sub

    Public Sub LoadAll()
        ' When the database is unreachable, nothing is loaded and the children stay as they are.
        If DatabaseState.CanConnect Then

            ' Reading the properties loads the logging filter, the response instruction and
            ' the lists with their handlers attached, once.
            _loggingFilter = LoggingFilter
            _responseInstruction = ResponseInstruction
            _actions = Actions
            _deviceTransactions = DeviceTransactions
            _escalations = Escalations
            _viewFilters = ViewFilters
        End If
    End Sub

    ''' <summary>
    ''' Return the Name of the settings
    ''' </summary>
    ''' <returns>The settings' name</returns>
    Public Overrides Function ToString() As String
        Return Name
    End Function

    ''' <summary>
    ''' Every instance receives the shared event; only the one with the same ID removes its own row
    ''' from the table and adopts the delivered row. Object.Equals compares the boxed column value
    ''' with ID by value.
    ''' </summary>
    Private Sub ModifiedRowDeletedEventHandler(ByVal row As DataRow)
        If Object.Equals(row("ID"), ID) Then
            _row.Table.Rows.Remove(_row)
            _row = row
            ' Read later by Save, RefreshChildren and CheckForChanges.
            ModifiedRowDeleted = True
        End If
    End Sub

    ''' <summary>
    ''' Adds this class's three properties to the base set, so bindings to Active, LoggingFilter and
    ''' Name read their values again.
    ''' </summary>
    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        OnPropertyChanged(ActiveEventArgs)
        OnPropertyChanged(LoggingFilterEventArgs)
        OnPropertyChanged(NameEventArgs)
    End Sub

    ''' <summary>
    ''' Attached to this object and also to the logging filter and the response instruction.
    ''' </summary>
    Private Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Do not flag as modified for the LastRefreshed property
        If Not Refreshing AndAlso e.PropertyName <> "LastRefreshed" Then _wasModified = True
    End Sub

    ''' <summary>
    ''' These handlers take item edits and collection additions or removals from the children; all
    ''' of them are muted while Refreshing is set.
    ''' </summary>
    Private Sub ItemHasChanged(sender As Object)
        If Not Refreshing Then _wasModified = True
    End Sub

    Private Sub CollectionHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not Refreshing Then _wasModified = True
    End Sub

    Private Sub ChildCollectionHasChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If Not Refreshing Then _wasModified = True
    End Sub

End Class
