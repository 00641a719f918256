Option Explicit On

Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.Common
Imports System.Security
Imports System.Threading
Imports Valvivio.Enums
Imports Valvivio.HelperClasses

''' <summary>
''' Event action that shows a map. The map is stored as Map_ID on the row and resolved against the
''' owning site's Maps on first read.
''' </summary>
Public Class MapAction
    Inherits EventAction

    ''' <summary>
    ''' The underlying map value.
    ''' </summary>
    Private _map As Map

    ''' <summary>
    ''' Flags that a property has been updated.
    ''' </summary>
    Private _wasModified As Boolean

    ''' <summary>
    ''' Flags that this MapAction was deleted and the corresponding row was replaced by a modified row.
    ''' </summary>
    ''' <remarks>This will be changed to True when a light refresh is processed and an existing action has been deleted.
    ''' Ex. A door transaction has been converted into an alarm action.</remarks>
    Protected ModifiedRowDeleted As Boolean

    ''' <summary>
    ''' Raised when a reject leaves this action without a stored row, so the owner can drop it.
    ''' </summary>
    Friend Event MapActionRejectedEvent(sender As MapAction)

    ''' <summary>
    ''' The SystemTransaction for Created and Updated Actions.
    ''' Saved on savechanges, I'm going to try and keep the SystemTransaction of a deleted action, 
    ''' but reject it in case the upsert fails.
    ''' </summary>
    Private _savedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' A place to hold a systemtransaction while validating.
    ''' </summary>
    Private _deletedSystemTransaction As SystemTransaction = Nothing

    ''' <summary>
    ''' Validation for this table can be done in two ways: calling validate and checking the errors collection or calling 
    ''' Validator.ValidateProperty and have it raise an exception. The first is more likely to be called from within WPF
    ''' because the UI will just keep passing the property name to Validate but WPF will handle errors.
    '''
    ''' This second way will be mostly called from our business layer to validate back end processes (Save, Acknowledge, Batch Required, etc...)
    ''' </summary>
    Protected Shared ReadOnly MapEventArgs As New PropertyChangedEventArgs("Map")
    ''' <summary>
    ''' Built once per instance with MemberName "Map"; the Map setter validates against it.
    ''' </summary>
    Private MapValidationContext As Object

    ''' <summary>
    ''' Gets or sets the map for this action.
    ''' </summary>
    ''' <value>The map.</value>
    <Required(ErrorMessageResourceName:="RequiredMap", ErrorMessageResourceType:=GetType(My.Resources.DataValidation))>
    Public Property Map As Map
        Get
            ' Resolved lazily and cached; stays Nothing while Map_ID is DBNull or no map of the
            ' site has that ID. RaisePropertyChangedEvents clears the cache so the next read looks
            ' the map up again.
            If _map Is Nothing AndAlso Not IsDBNull(_row.Item("Map_ID")) Then
                _map = CType(CType(Parent, TransactionSettings).Parent, Site).Maps.FirstOrDefault(Function(x) Object.Equals(x.ID, _row.Item("Map_ID")))
            End If
            Return _map
        End Get
        Set(value As Map)
            'Validator.ValidateProperty called from the UI layer properly deconstructs the validation results(so the window collapses properly).
            'It also highlights any bound controls correctly using the datacontext.
            Validator.ValidateProperty(value, MapValidationContext)
            ' The old value is read before _map is overwritten, so the history keeps the previous
            ' map for the audit entry.
            _propertyHistory.Add("Map", Me.Map, Me, False, "", True, Nothing)
            _map = value
            ' Required makes ValidateProperty throw for Nothing, so _map is set here.
            _row.Item("Map_ID") = _map.ID
            OnPropertyChanged(MapEventArgs)
        End Set
    End Property

#Region "IDataErrorInfo"

    Default Public Overrides ReadOnly Property Item(propertyName As String) As String
        Get
            Return MyBase.Item(propertyName)
        End Get
    End Property

#End Region

    Public Overrides ReadOnly Property WasModified As Boolean
        Get
            Return _wasModified
        End Get
    End Property

    ''' <summary>
    ''' Populated MapAction
    ''' </summary>
    ''' <param name="row">The row.</param>
    ''' <param name="parentTransactionSettings">The parent.</param>
    Protected Friend Sub New(ByVal row As DataRow, ByVal parentTransactionSettings As TransactionSettings)
        MyBase.New(row, parentTransactionSettings, EventActionType.MapAction)
        MapValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Map"}
        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        ' Every instance hears this shared event; the handler acts only on the row whose ID
        ' matches.
        AddHandler DAL.MapAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
    End Sub

    Protected Friend Sub New(ByVal parentTransactionSettings As TransactionSettings)
        ' The row starts detached, which Save reports as Created.
        MyBase.New(DAL.MapAction.Create, parentTransactionSettings, EventActionType.MapAction)
        MapValidationContext = New ValidationContext(Me, Nothing, Nothing) With {.MemberName = "Map"}
        'Defaults
        TimeZone = TimeZone.AllDay
        _row.Item("DuringTimeZone") = True

        AddHandler PropertyChanged, AddressOf PropertyHasChanged
        AddHandler DAL.MapAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        ' The defaults above are set before the handler is attached and don't flag the action, so
        ' a new action is marked modified here.
        _wasModified = True
    End Sub

#Region "Database"

    ''' <summary>
    ''' Commits a new map action to the database.
    ''' </summary>
    ''' <exception cref="T:System.Data.DBConcurrencyException">An error occurred during the update, the row was not found in the table, or the row was modified by another user.  
    '''             The number of rows updated was -1.</exception>
    Friend Overrides Sub Save(transaction As DbTransaction)
        'Set the default
        Dim systemAction As SystemTransactionType = Nothing
        '=====For updating the system message====================
        If _row.RowState = DataRowState.Detached Then
            ' RowState is read before Add and Save, because saving changes it.
            systemAction = SystemTransactionType.Created
        ElseIf _row.RowState = DataRowState.Deleted Then
            systemAction = SystemTransactionType.Deleted
        Else
            systemAction = SystemTransactionType.Updated
        End If
        '========================================================

        If _row.RowState <> DataRowState.Deleted Then
            ' Deleted rows stay in the table so that Save can send the delete.
            DAL.MapAction.Add(_row)
        End If

        'Only save rows that have changed.
        DAL.MapAction.Save(_row, transaction)

        ' An audit entry is built only when properties were changed. A held deleted transaction is
        ' saved instead of a new one.
        If _deletedSystemTransaction Is Nothing AndAlso _propertyHistory.Count > 0 Then
            'This needs to be here because the system transaction is marked as orphaned and will be deleted on reject.
            _savedSystemTransaction = PropertyHistory.CreateSystemTransaction(systemAction,
                New List(Of Object)({Me}),
                _propertyHistory,
                Parent.Parent,
                "",
                Parent.Name)
            ' Saved in the same transaction as the row, so AcceptChanges or RejectChanges settles
            ' both together.
            _savedSystemTransaction.Save(transaction)
        ElseIf _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.Save(transaction)
        End If
    End Sub

    Protected Friend Overrides Sub Delete()
        DAL.MapAction.Delete(_row)
    End Sub

#End Region

#Region "Update DataRow"

    ''' <summary>
    ''' Accepts the changes.
    ''' </summary>
    Friend Sub AcceptChanges()
        _row.AcceptChanges()
        If _row.RowState = DataRowState.Detached Then
            RemoveHandler DAL.MapAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
        End If
        ' History is cleared so the next Save doesn't audit the same edits again.
        _propertyHistory.Clear()
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.AcceptChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        'Save the modified state of this action, so that it isn't cleared if it's a light refresh.
        Dim originalWasModified = _wasModified

        ' Read before the reload, so rows that come back with a higher version were changed in the
        ' database.
        Dim maxRowVersion = DAL.MapAction.GetMaxRowVersion(CType(Parent, TransactionSettings).ID)

        'MapActions are only loaded with the selected site added to the links table.
        'Refresh the link table and the underlying table. We have to do this to get an updated rowversion.
        If keepChanges And WasModified Then
            ' This ID is added so Populate keeps the local edits of this row. A list passed in by
            ' the caller gains the ID as well.
            If modifiedIDs Is Nothing Then
                modifiedIDs = New List(Of Guid)
                modifiedIDs.Add(ID)
            ElseIf Not modifiedIDs.Contains(ID) Then
                modifiedIDs.Add(ID)
            End If
        End If
        ' The link table is refreshed before the actions it joins.
        DAL.JoinTransactionSettingsMapActions.Populate(CType(Parent, TransactionSettings).ID, keepChanges, False)
        DAL.MapAction.Populate(CType(Parent, TransactionSettings).ID, keepChanges, modifiedIDs)
        CheckForChanges(maxRowVersion)

        If keepChanges Then
            _wasModified = originalWasModified
        Else
            _wasModified = False
        End If
    End Sub

    Protected Friend Overrides Sub CheckForChanges(maxRowVersion As Long)
        ' A row version above the pre-reload maximum means the reload brought a newer row.
        If OriginalRowVersion > maxRowVersion Then
            RaisePropertyChangedEvents()
        End If
    End Sub

    ''' <summary>
    ''' Rejects the changes.
    ''' </summary>
    Public Overrides Sub RejectChanges()
        ' A detached row was never stored, so rejecting discards the whole action.
        If _row.RowState = DataRowState.Detached Then
            RemoveHandler DAL.MapAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
            RaiseEvent MapActionRejectedEvent(Me)
        Else
            MyBase.RejectChanges()
            ' Rejecting a row that was only added detaches it.
            If _row.RowState = DataRowState.Detached Then
                RemoveHandler DAL.MapAction.ModifiedRowDeletedEvent, AddressOf ModifiedRowDeletedEventHandler
                RaiseEvent MapActionRejectedEvent(Me)
            Else
                RaisePropertyChangedEvents()
            End If
        End If
        _propertyHistory.Clear()
        ' Both audit transactions are rejected as well, so no audit survives a rejected edit.
        If _savedSystemTransaction IsNot Nothing Then
            _savedSystemTransaction.RejectChanges()
            _savedSystemTransaction = Nothing
        End If
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        _wasModified = False
    End Sub

    ''' <summary>
    ''' Handles this row if it's modified.
    ''' </summary>
    ''' <param name="row">The modified row.</param>
    Private Sub ModifiedRowDeletedEventHandler(row As DataRow)
        If Object.Equals(row.Item("ID"), ID) Then
            ' The old row leaves its table before the replacement row is adopted.
            _row.Table.Rows.Remove(_row)
            _row = row
        End If
    End Sub

#End Region

    Protected Overrides Sub RaisePropertyChangedEvents()
        MyBase.RaisePropertyChangedEvents()
        'This will cause WPF to requery the virtual relationship
        _map = Nothing
        OnPropertyChanged(MapEventArgs)
    End Sub

    Private Sub PropertyHasChanged(sender As Object, e As PropertyChangedEventArgs)
        ' A refresh timestamp alone doesn't count as a user change.
        If e.PropertyName <> "LastRefreshed" Then
            _wasModified = True
        End If
    End Sub

    Private Sub ItemHasChanged(sender As Object)
        _wasModified = True
    End Sub

    Private Sub CollectionHasChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
        _wasModified = True
    End Sub

End Class

''' <summary>
''' Maps of one site. The list reloads on a timer and follows template add and delete events.
''' </summary>
Public Class MapList
    Inherits MTObservableCollection(Of Map)

#Region "Fields"

    ''' <summary>
    ''' Gets the parent object that holds this list.
    ''' </summary>
    Private _parent As Site


#End Region

#Region " Timer "

    Private _refreshTimer As Timers.Timer
    Private ReadOnly Property RefreshTimer As Timers.Timer
        Get
            If _refreshTimer Is Nothing Then
                ' RefreshTime is in milliseconds. Elapsed runs on a thread-pool thread.
                _refreshTimer = New Timers.Timer(ApplicationSettings.RefreshTime)
                AddHandler _refreshTimer.Elapsed, AddressOf AutoRefresh
            End If
            Return _refreshTimer
        End Get
    End Property

#End Region

#Region "Constructors"

    Protected Friend Sub New(site As Site)
        MyBase.New(DAL.Template.GetMaps(site))
        _parent = site

        'Update the list when maps are added or deleted.
        AddHandler DAL.Template.MapTemplateAdded, AddressOf TemplateAdded
        AddHandler DAL.Template.TemplateDeleted, AddressOf TemplateRemoved

        RefreshTimer.Start()
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Deletes the specified item from the db.
    ''' </summary>
    ''' <param name="item">The item.</param>
    Public Function Delete(ByVal item As Map) As Boolean

        ' Deleting requires the Delete-Maps role; otherwise a SecurityException is thrown.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Maps") Then
            Throw New SecurityException
        End If

        If Items.IndexOf(item) >= 0 Then
            Try
                ' The database delete comes first, so a failure leaves the map in the list.
                item.Delete()
                MyBase.Remove(item)
                Return True
            Catch ex As Exception
                Throw ex
            End Try
        Else
            ' A map not in the list is accepted only if it is new, and then it is only rejected.
            ' For any other map the result is False.
            If item.IsNew Then
                item.RejectChanges()
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Deletes this object and all children.
    ''' </summary>
    Friend Sub Delete()

        For Each item In Items
            item.Delete(False)
            ' Remembered so RejectChanges can put it back.
            _removedMaps.Add(item)
        Next

        ' Cleared after the loop, since the collection can't change while it is enumerated.
        ClearItems()

    End Sub

    Private _removedMaps As New List(Of Map)

    Friend Sub RejectChanges()
        'Add the deleted items back to the collection.
        For Each item In _removedMaps
            ' Restored before the reject loop, so restored maps are rejected too.
            Add(item)
        Next
        _removedMaps.Clear()

        'Reject all the changes.
        For Each item In Items
            item.RejectChanges()
        Next
    End Sub

    Friend Sub AcceptChanges()
        For Each item In Items
            item.AcceptChanges()
        Next
        _removedMaps.Clear()
    End Sub

    Public Sub Refresh(Optional keepChanges As Boolean = False)
        ' With no connection the refresh is skipped and the list is left unchanged.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
#If DEBUG Then
            Console.WriteLine("Cannot connect to database so ignoring refresh.")
#End If
            Exit Sub
        End If
        'Get a copy of the original list.
        Dim orgList = Items.ToList

        'Save the max rowversion per object type.
        Dim maxRowVersion = DAL.Template.GetMaxRowVersion(_parent.ID)

        'Refresh the table with all the rows that match keepchanges. This will insert, update or delete rows.
        DAL.Template.Populate(_parent.ID, GetType(Map), keepChanges)

        'Check the old list for which objects changed. Raisechangedevents to refresh tables.
        For Each item In orgList
            item.CheckForChanges(maxRowVersion)
        Next

    End Sub

    Private Sub AutoRefresh(sender As Object, e As Timers.ElapsedEventArgs)
        ' Automatic refreshes keep local edits.
        Refresh(True)

        ' Re-read after every refresh, so a changed setting applies from the next tick.
        RefreshTimer.Interval = ApplicationSettings.RefreshTime
    End Sub

#End Region

#Region "Event Handlers"

    Private Sub TemplateRemoved(templateID As Guid, templateType As Type)
        ' The event fires for every template type, and only maps concern this list.
        If templateType Is GetType(Map) Then
            Dim template As Map = Nothing
            template = Items.FirstOrDefault(Function(x) Object.Equals(x.ID, templateID))
            If template IsNot Nothing Then Remove(template)
        End If
    End Sub

    Private Sub TemplateAdded(templateDetails As DataRow, templateType As Type, siteID As Guid)
        If templateType Is GetType(Map) Then
            ' Only maps of this list's site are added.
            If Object.Equals(siteID, _parent.ID) Then
                ' Skipped when the ID is already listed, so a repeated event adds no duplicate.
                If Items.FirstOrDefault(Function(x) Object.Equals(x.ID, templateDetails.Item("ID"))) Is Nothing Then
                    Dim newObj As New Map(templateDetails, _parent)
                    Add(newObj)
                End If
            End If
        End If
    End Sub

#End Region
End Class
