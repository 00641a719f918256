' Keeps the event actions of one transaction settings item as an observable list and tracks, until
' AcceptChanges, which actions were added or removed, each with the link row that joins it to its
' parent. Add and Remove record pending link rows in two dictionaries rather than touching the
' database. Save then writes deletions, the actions themselves and new links inside one
' DbTransaction, and AcceptChanges or RejectChanges ends the edit. Refresh reloads the link and
' action tables and lets each item compare itself with the newest row version of its own table.
' Shared data-layer row events and each item's change and rejection events also change the list,
' without going through the tracking dictionaries.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Data.Common
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses
''' <summary>
''' A collection of event actions within a parent transaction settings item
''' </summary>
''' <see cref="EventAction" />
''' <see cref="EventType" />
Public Class EventActionList : Inherits MTObservableCollection(Of EventAction)

    ''' <summary>
    ''' Raised when any held action reports a change, except a change to LastRefreshed; see the
    ''' ItemHasChanged overloads.
    ''' </summary>
    Public Event ItemChanged(sender As EventAction)

    ''' <summary>
    ''' Newest row version found in each action table for this parent. Refresh stores these values
    ''' and CheckForChanges hands each item the one for its own table.
    ''' </summary>
    Private maxRowVersionCommand, maxRowVersionEmail, maxRowVersionMap, maxRowVersionVideo As Long
    ''' <summary>
    ''' Owning settings item; its ID keys every link-row lookup and filters the shared row events.
    ''' </summary>
    Private parent As TransactionSettings
    ''' <summary>
    ''' Actions added since the last AcceptChanges, each with the new link row that Save will
    ''' insert. Add and Remove each cancel a pending entry in the other dictionary instead of adding
    ''' a second one.
    ''' </summary>
    Private addedRows As New Dictionary(Of EventAction, DataRow)
    ''' <summary>
    ''' Actions removed since the last AcceptChanges, each with its existing link row that Save will
    ''' delete.
    ''' </summary>
    Private deletedRows As New Dictionary(Of EventAction, DataRow)

    Protected Friend Sub New(parentTransactionSettings As TransactionSettings)
        MyBase.New(TransactionSettingsEventActions.GetTransactionSettingsEventActions(parentTransactionSettings))
        parent = parentTransactionSettings

        ' These row events are shared by all lists, so each handler checks the parent ID before
        ' acting. Added rows come from the action tables, and deleted rows come from the link
        ' tables.
        AddHandler DAL.CommandAction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinTransactionSettingsCommandActions.RowDeletedEvent, AddressOf RowDeletedEventHandler

        AddHandler DAL.EmailAction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinTransactionSettingsEmailActions.RowDeletedEvent, AddressOf RowDeletedEventHandler

        AddHandler DAL.MapAction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinTransactionSettingsMapActions.RowDeletedEvent, AddressOf RowDeletedEventHandler

        AddHandler DAL.VideoAction.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler JoinTransactionSettingsVideoActions.RowDeletedEvent, AddressOf RowDeletedEventHandler

        ' Loaded items get the same change and rejection handlers that Add and
        ' RowAddedEventHandler attach to new items. An item of any other type stops construction.
        For Each item In Items
            Select Case item.EventType
                Case EventActionType.CommandAction
                    AddHandler CType(item, CommandAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, CommandAction).CommandActionRejectedEvent, AddressOf CommandActionRejectedEventHandler
                Case EventActionType.EmailAction
                    AddHandler CType(item, EmailAction).PropertyChanged, AddressOf ItemHasChanged
                    ' EmailAction also has a one-argument ItemChanged event, which is served by
                    ' the matching ItemHasChanged overload.
                    AddHandler CType(item, EmailAction).ItemChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, EmailAction).EmailActionRejectedEvent, AddressOf EmailActionRejectedEventHandler
                Case EventActionType.MapAction
                    AddHandler CType(item, MapAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, MapAction).MapActionRejectedEvent, AddressOf MapActionRejectedEventHandler
                Case EventActionType.VideoAction
                    AddHandler CType(item, VideoAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, VideoAction).VideoActionRejectedEvent, AddressOf VideoActionRejectedEventHandler
                Case Else
                    Throw New ArgumentException("Not a valid event action")
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Returns the same item it was given. It throws instead of adding for null, a duplicate, a
    ''' site with no maps or video devices, or an unknown type.
    ''' </summary>
    Public Shadows Function Add(item As EventAction) As EventAction
        If item Is Nothing Then Throw New ArgumentNullException(Nothing,
                                                     "Please provide an event action")
        If MyBase.Contains(item) Then
            Throw New ArgumentException("This event action already exists")
        End If

        ' Map and video actions need at least one map or video device on the owning site.
        ' parent.Parent is cast to Site, so the settings item must belong to one.
        If TypeOf item Is MapAction AndAlso
           CType(parent.Parent, Site).Maps.Count = 0 Then
            Throw New ArgumentException(Utils.GetResource("NoMapsOnSite"))
        End If

        If TypeOf item Is VideoAction AndAlso
           CType(parent.Parent, Site).VideoDevices.Count = 0 Then
            Throw New ArgumentException(Utils.GetResource("NoVideoDevicesOnSite"))
        End If

        ' Re-adding an action removed since the last AcceptChanges just cancels the pending
        ' deletion. Its link row still exists and this class never detaches its handlers, so
        ' nothing new is created. For example, Remove(B) followed by Add(B) leaves both
        ' dictionaries as they were.
        If deletedRows.ContainsKey(item) Then
            deletedRows.Remove(item)
        Else
            ' Otherwise a new link row is built from the action's own parent ID and kept for Save
            ' to insert, and the change and rejection handlers are attached.
            Select Case item.EventType
                Case EventActionType.CommandAction
                    addedRows.Add(item,
                              JoinTransactionSettingsCommandActions.Create(item.Parent.ID, item.ID))
                    AddHandler CType(item, CommandAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, CommandAction).CommandActionRejectedEvent, AddressOf CommandActionRejectedEventHandler
                Case EventActionType.EmailAction
                    addedRows.Add(item,
                              JoinTransactionSettingsEmailActions.Create(item.Parent.ID, item.ID))
                    AddHandler CType(item, EmailAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, EmailAction).ItemChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, EmailAction).EmailActionRejectedEvent, AddressOf EmailActionRejectedEventHandler
                Case EventActionType.MapAction
                    addedRows.Add(item,
                              JoinTransactionSettingsMapActions.Create(item.Parent.ID, item.ID))
                    AddHandler CType(item, MapAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, MapAction).MapActionRejectedEvent, AddressOf MapActionRejectedEventHandler
                Case EventActionType.VideoAction
                    addedRows.Add(item,
                              JoinTransactionSettingsVideoActions.Create(item.Parent.ID, item.ID))
                    AddHandler CType(item, VideoAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, VideoAction).VideoActionRejectedEvent, AddressOf VideoActionRejectedEventHandler
                Case Else
                    Throw New ArgumentException("Not a valid event action")
            End Select
        End If

        ' MyBase.Add bypasses this Shadows method, so the tracking above happens once.
        MyBase.Add(item)

        Return item
    End Function

    Public Shadows Sub Remove(item As EventAction)

        If item Is Nothing Then Throw New ArgumentNullException(Nothing,
                                                     "Please provide an event action")
        ' Removing an item that is not in the list does nothing.
        If Not Contains(item) Then Exit Sub

        ' An action added since the last AcceptChanges has no stored link, so dropping its pending
        ' row is enough. Add(A) followed by Remove(A) leaves nothing for Save to write.
        If addedRows.ContainsKey(item) Then
            addedRows.Remove(item)
        Else
            ' For a stored action, the current link row is looked up by parent ID and action ID
            ' and kept so Save can delete it. Handlers stay attached so a later Add can restore
            ' the action.
            Select Case item.EventType
                Case EventActionType.CommandAction
                    deletedRows.Add(item,
                                    JoinTransactionSettingsCommandActions.Find(parent.ID, item.ID))
                Case EventActionType.EmailAction
                    deletedRows.Add(item,
                                    JoinTransactionSettingsEmailActions.Find(parent.ID, item.ID))
                Case EventActionType.MapAction
                    deletedRows.Add(item,
                                    JoinTransactionSettingsMapActions.Find(parent.ID, item.ID))
                Case EventActionType.VideoAction
                    deletedRows.Add(item,
                                    JoinTransactionSettingsVideoActions.Find(parent.ID, item.ID))
                Case Else
                    Throw New ArgumentException("Not a valid event action")
            End Select
        End If

        MyBase.Remove(item)

    End Sub

    ''' <summary>
    ''' Works inside the caller's transaction and does not commit it. AcceptChanges is a separate
    ''' step after a successful save.
    ''' </summary>
    Friend Shadows Sub Save(transaction As DbTransaction)
        ' Deletions go first. Each link row is deleted and saved before its action, so the action
        ' row is removed only after the link that carries its ID.
        For Each pair In deletedRows
            Select Case pair.Key.EventType
                Case EventActionType.CommandAction
                    JoinTransactionSettingsCommandActions.Delete(pair.Value)
                    JoinTransactionSettingsCommandActions.Save(pair.Value, transaction)
                    CType(pair.Key, CommandAction).Delete()
                    CType(pair.Key, CommandAction).Save(transaction)
                Case EventActionType.EmailAction
                    JoinTransactionSettingsEmailActions.Delete(pair.Value)
                    JoinTransactionSettingsEmailActions.Save(pair.Value, transaction)
                    CType(pair.Key, EmailAction).Delete()
                    CType(pair.Key, EmailAction).Save(transaction)
                Case EventActionType.MapAction
                    JoinTransactionSettingsMapActions.Delete(pair.Value)
                    JoinTransactionSettingsMapActions.Save(pair.Value, transaction)
                    CType(pair.Key, MapAction).Delete()
                    CType(pair.Key, MapAction).Save(transaction)
                Case EventActionType.VideoAction
                    JoinTransactionSettingsVideoActions.Delete(pair.Value)
                    JoinTransactionSettingsVideoActions.Save(pair.Value, transaction)
                    CType(pair.Key, VideoAction).Delete()
                    CType(pair.Key, VideoAction).Save(transaction)
            End Select
        Next

        ' Every remaining action then saves itself, so new actions are stored before the link rows
        ' below refer to them.
        For Each item In Items
            Select Case item.EventType
                Case EventActionType.CommandAction
                    CType(item, CommandAction).Save(transaction)
                Case EventActionType.EmailAction
                    CType(item, EmailAction).Save(transaction)
                Case EventActionType.MapAction
                    CType(item, MapAction).Save(transaction)
                Case EventActionType.VideoAction
                    CType(item, VideoAction).Save(transaction)
            End Select
        Next

        ' New link rows are written last, after the action rows they reference have been saved.
        For Each pair In addedRows
            Select Case pair.Key.EventType
                Case EventActionType.CommandAction
                    JoinTransactionSettingsCommandActions.Add(pair.Value)
                    JoinTransactionSettingsCommandActions.Save(pair.Value, transaction)
                Case EventActionType.EmailAction
                    JoinTransactionSettingsEmailActions.Add(pair.Value)
                    JoinTransactionSettingsEmailActions.Save(pair.Value, transaction)
                Case EventActionType.MapAction
                    JoinTransactionSettingsMapActions.Add(pair.Value)
                    JoinTransactionSettingsMapActions.Save(pair.Value, transaction)
                Case EventActionType.VideoAction
                    JoinTransactionSettingsVideoActions.Add(pair.Value)
                    JoinTransactionSettingsVideoActions.Save(pair.Value, transaction)
            End Select

        Next
    End Sub

    ''' <summary>
    ''' Used when the whole parent goes away. Every action is marked deleted and moved to
    ''' deletedRows, so a following Save removes links and actions in the same order as above.
    ''' </summary>
    Protected Friend Shadows Sub Delete()
        ' Actions that were already removed only need their own row and their link row marked
        ' deleted here.
        For Each pair In deletedRows
            pair.Key.Delete()
            pair.Value.Delete()
        Next

        ' Items is copied first, because the loop removes entries from the collection it would
        ' otherwise be iterating.
        Dim itemArray As EventAction() = Items.ToArray()

        For Each item In itemArray
            ' Actions that were never saved are simply dropped together with their pending link
            ' row.
            If addedRows.ContainsKey(item) Then
                addedRows.Remove(item)
                MyBase.Remove(item)
                Continue For
            End If
            Dim row As DataRow
            Select Case item.EventType
                Case EventActionType.CommandAction
                    row = JoinTransactionSettingsCommandActions.Find(parent.ID, item.ID)
                    row.Delete()
                    deletedRows.Add(item, row)
                Case EventActionType.EmailAction
                    row = JoinTransactionSettingsEmailActions.Find(parent.ID, item.ID)
                    row.Delete()
                    deletedRows.Add(item, row)
                Case EventActionType.MapAction
                    row = JoinTransactionSettingsMapActions.Find(parent.ID, item.ID)
                    row.Delete()
                    deletedRows.Add(item, row)
                Case EventActionType.VideoAction
                    row = JoinTransactionSettingsVideoActions.Find(parent.ID, item.ID)
                    row.Delete()
                    deletedRows.Add(item, row)
            End Select
            ' The action itself is marked deleted and removed through MyBase.Remove, so Remove
            ' does not record it a second time.
            item.Delete()
            MyBase.Remove(item)
        Next
    End Sub

    ''' <summary>
    ''' Marks every touched row as current, in the same three phases as Save. Clearing both
    ''' dictionaries at the end leaves no pending changes for the next edit.
    ''' </summary>
    Friend Shadows Sub AcceptChanges()
        For Each pair In deletedRows
            Select Case pair.Key.EventType
                Case EventActionType.CommandAction
                    JoinTransactionSettingsCommandActions.AcceptChanges(pair.Value)
                    CType(pair.Key, CommandAction).AcceptChanges()
                Case EventActionType.EmailAction
                    JoinTransactionSettingsEmailActions.AcceptChanges(pair.Value)
                    CType(pair.Key, EmailAction).AcceptChanges()
                Case EventActionType.MapAction
                    JoinTransactionSettingsMapActions.AcceptChanges(pair.Value)
                    CType(pair.Key, MapAction).AcceptChanges()
                Case EventActionType.VideoAction
                    JoinTransactionSettingsVideoActions.AcceptChanges(pair.Value)
                    CType(pair.Key, VideoAction).AcceptChanges()
            End Select
        Next

        For Each item In Items
            Select Case item.EventType
                Case EventActionType.CommandAction
                    CType(item, CommandAction).AcceptChanges()
                Case EventActionType.EmailAction
                    CType(item, EmailAction).AcceptChanges()
                Case EventActionType.MapAction
                    CType(item, MapAction).AcceptChanges()
                Case EventActionType.VideoAction
                    CType(item, VideoAction).AcceptChanges()
            End Select
        Next

        For Each pair In addedRows
            Select Case pair.Key.EventType
                Case EventActionType.CommandAction
                    JoinTransactionSettingsCommandActions.AcceptChanges(pair.Value)
                Case EventActionType.EmailAction
                    JoinTransactionSettingsEmailActions.AcceptChanges(pair.Value)
                Case EventActionType.MapAction
                    JoinTransactionSettingsMapActions.AcceptChanges(pair.Value)
                Case EventActionType.VideoAction
                    JoinTransactionSettingsVideoActions.AcceptChanges(pair.Value)
            End Select
        Next

        addedRows.Clear()
        deletedRows.Clear()
    End Sub

    ''' <summary>
    ''' keepChanges and modifiedIDs are passed straight to the data layer. Nothing happens when
    ''' DatabaseState.CanConnect is False, so the stored row versions keep their previous values.
    ''' </summary>
    Friend Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        If DatabaseState.CanConnect Then
            'Get the max row version on the child tables
            maxRowVersionCommand = DAL.CommandAction.GetMaxRowVersion(parent.ID)
            maxRowVersionEmail = DAL.EmailAction.GetMaxRowVersion(parent.ID)
            maxRowVersionMap = DAL.MapAction.GetMaxRowVersion(parent.ID)
            maxRowVersionVideo = DAL.VideoAction.GetMaxRowVersion(parent.ID)

            ' Each link table is populated before its action table. Any row events raised while
            ' populating reach this list only through the handlers attached in the constructor.
            JoinTransactionSettingsCommandActions.Populate(parent.ID, keepChanges, False)
            DAL.CommandAction.Populate(parent.ID, keepChanges, modifiedIDs)

            JoinTransactionSettingsEmailActions.Populate(parent.ID, keepChanges, False)
            DAL.EmailAction.Populate(parent.ID, keepChanges, modifiedIDs)

            JoinTransactionSettingsMapActions.Populate(parent.ID, keepChanges, False)
            DAL.MapAction.Populate(parent.ID, keepChanges, modifiedIDs)

            JoinTransactionSettingsVideoActions.Populate(parent.ID, keepChanges, False)
            DAL.VideoAction.Populate(parent.ID, keepChanges, modifiedIDs)

            ' CheckForChanges runs last, so items compare against the row versions read at the
            ' start of this refresh.
            CheckForChanges()
        End If
    End Sub

    ''' <summary>
    ''' Each item gets the maximum version of its own action table; for example, an email action
    ''' receives maxRowVersionEmail and never the command value.
    ''' </summary>
    Friend Sub CheckForChanges()
        For Each item In Items
            Select Case item.EventType
                Case EventActionType.CommandAction
                    CType(item, CommandAction).CheckForChanges(maxRowVersionCommand)
                Case EventActionType.EmailAction
                    CType(item, EmailAction).CheckForChanges(maxRowVersionEmail)
                Case EventActionType.MapAction
                    CType(item, MapAction).CheckForChanges(maxRowVersionMap)
                Case EventActionType.VideoAction
                    CType(item, VideoAction).CheckForChanges(maxRowVersionVideo)
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Pending additions are undone and removed, and pending removals are put back without new link
    ''' rows. Then every item still present rolls back its own edits.
    ''' </summary>
    Public Sub RejectChanges()
        For Each item In addedRows.Keys
            item.RejectChanges()
            MyBase.Remove(item)
        Next
        addedRows.Clear()
        For Each item In deletedRows.Keys
            ' MyBase.Add restores the item without Add's checks or a new link row, and its
            ' handlers are still attached from before.
            MyBase.Add(item)
        Next
        deletedRows.Clear()

        For Each item In Items
            Select Case item.EventType
                Case EventActionType.CommandAction
                    CType(item, CommandAction).RejectChanges()
                Case EventActionType.EmailAction
                    CType(item, EmailAction).RejectChanges()
                Case EventActionType.MapAction
                    CType(item, MapAction).RejectChanges()
                Case EventActionType.VideoAction
                    CType(item, VideoAction).RejectChanges()
            End Select
        Next
    End Sub

    ''' <summary>
    ''' Create and add a new event action
    ''' </summary>
    ''' <param name="type">The type of action to create</param>
    ''' <returns>The newly created EventAction object</returns>
    Public Function Create(type As EventActionType) As EventAction
        ' The action is built bound to this list's parent and then routed through Add, so Add's
        ' checks apply. For example, a map action on a site with no maps throws and is not added.
        Dim item As EventAction
        Select Case type
            Case EventActionType.CommandAction
                item = New CommandAction(parent)
            Case EventActionType.EmailAction
                item = New EmailAction(parent)
            Case EventActionType.MapAction
                item = New MapAction(parent)
            Case EventActionType.VideoAction
                item = New VideoAction(parent)
            Case Else
                Throw New ArgumentException("Not a valid event action")
        End Select

        Add(item)

        Return item
    End Function


#Region " Row Added / Deleted Handlers "

    ''' <summary>
    ''' Handles rows added to every list's action tables. Only rows for this parent whose ID is not
    ''' already held become new items, so an action already added through Add is not duplicated.
    ''' </summary>
    Private Sub RowAddedEventHandler(row As DataRow,
                                     type As EventActionType,
                                     transactionSettingsID As Guid)
        If Equals(parent.ID, transactionSettingsID) AndAlso
           Items.FirstOrDefault(Function(x) x.ID = CType(row("ID"), Guid)) Is Nothing Then 'Check to see if the action is already in the list

            Dim item As EventAction = Nothing

            Select Case type
                Case EventActionType.CommandAction
                    item = New CommandAction(row, parent)
                    AddHandler CType(item, CommandAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, CommandAction).CommandActionRejectedEvent, AddressOf CommandActionRejectedEventHandler
                Case EventActionType.EmailAction
                    item = New EmailAction(row, parent)
                    AddHandler CType(item, EmailAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, EmailAction).ItemChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, EmailAction).EmailActionRejectedEvent, AddressOf EmailActionRejectedEventHandler
                Case EventActionType.MapAction
                    item = New MapAction(row, parent)
                    AddHandler CType(item, MapAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, MapAction).MapActionRejectedEvent, AddressOf MapActionRejectedEventHandler
                Case EventActionType.VideoAction
                    item = New VideoAction(row, parent)
                    AddHandler CType(item, VideoAction).PropertyChanged, AddressOf ItemHasChanged
                    AddHandler CType(item, VideoAction).VideoActionRejectedEvent, AddressOf VideoActionRejectedEventHandler
            End Select

            ' MyBase.Add skips addedRows, because the row came from the data layer and not from an
            ' edit in this list.
            MyBase.Add(item)
        End If
    End Sub

    ''' <summary>
    ''' The same handler serves all four link tables, so commandActionID is matched against actions
    ''' of every type.
    ''' </summary>
    Private Sub RowDeletedEventHandler(transactionSettingsID As Guid, commandActionID As Guid)
        If Equals(parent.ID, transactionSettingsID) Then
            ' ToList keeps collection order, so the index found is valid for RemoveAt. A missing
            ' ID gives -1 and is ignored.
            Dim index As Integer = Items.ToList.FindIndex(Function(x) Equals(x.ID, commandActionID))

            If index >= 0 Then MyBase.RemoveAt(index)
        End If
    End Sub

#End Region

#Region " Rejection handlers "

    ''' <summary>
    ''' The rejection handlers remove the item directly and leave addedRows and deletedRows
    ''' untouched.
    ''' </summary>
    Private Sub CommandActionRejectedEventHandler(item As CommandAction)
        MyBase.Remove(item)
    End Sub

    Private Sub EmailActionRejectedEventHandler(item As EmailAction)
        MyBase.Remove(item)
    End Sub

    Private Sub MapActionRejectedEventHandler(item As MapAction)
        MyBase.Remove(item)
    End Sub

    Private Sub VideoActionRejectedEventHandler(item As VideoAction)
        MyBase.Remove(item)
    End Sub
#End Region

#Region " Item Changed handlers "
    ''' <summary>
    ''' Changes to LastRefreshed are filtered out so that refresh bookkeeping does not show up as an
    ''' item edit.
    ''' </summary>
    Private Sub ItemHasChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName <> "LastRefreshed" Then
            RaiseEvent ItemChanged(CType(sender, EventAction))
        End If
    End Sub
    ''' <summary>
    ''' One-argument overload for EmailAction's own ItemChanged event; it forwards every change
    ''' without filtering.
    ''' </summary>
    Private Sub ItemHasChanged(sender As Object)
        RaiseEvent ItemChanged(CType(sender, EventAction))
    End Sub
#End Region

End Class
