' Keeps a bank's floors as an observable list and records, until Save, which bank-floor join rows
' were added or removed. Add and Remove put pending rows in two dictionaries keyed by floor. Save
' writes the floors, the join rows and, when flagged, comms server-package rows inside the
' caller's transaction. AcceptChanges or RejectChanges then commits or rolls back that pending
' state. Shared data-layer events and floor events keep the list in step with rows changed
' elsewhere.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports System.Data.Common

Public Class FloorList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of Floor)

    ''' <summary>
    ''' Typed as Object, so calls such as parent.ID and parent.id are late-bound; most paths check
    ''' for a Bank before casting.
    ''' </summary>
    Private parent As Object
    ''' <summary>
    ''' Join rows created by Add for floors not yet saved; Remove and RejectChanges reject them
    ''' instead of deleting them.
    ''' </summary>
    Private addedRows As Dictionary(Of Floor, DataRow)
    ''' <summary>
    ''' Join rows to delete on Save, keyed by removed floor; a value can be Nothing if Find returned
    ''' nothing, which AcceptChanges filters out.
    ''' </summary>
    Private deletedRows As Dictionary(Of Floor, DataRow)

    ''' <summary>
    ''' Server-package rows built by the last Save, kept so AcceptChanges or RejectChanges can
    ''' finish them.
    ''' </summary>
    Private _CommsFloorRows As List(Of DataRow)
    ''' <summary>
    ''' Set when floors are added or a timezone or destination-mode property changes; tells Save to
    ''' build comms packages.
    ''' </summary>
    Private _getCommsAssTZPackages As Boolean

    ''' <summary>
    ''' Leaves parent unset, so Create assigns it before adding floors; Add, Remove and Save read
    ''' parent.GetType and would fail on Nothing.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New()
        addedRows = New Dictionary(Of Floor, DataRow)
        deletedRows = New Dictionary(Of Floor, DataRow)

        _CommsFloorRows = New List(Of DataRow)
        _getCommsAssTZPackages = False

        ' The data-layer events are reached through the type, so each list hears every bank's
        ' rows; the handlers filter by parent ID.
        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler

        For Each item In MyBase.Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
            AddHandler item.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    ''' <summary>
    ''' Loads the bank's existing floors from the data layer; these start with no pending rows.
    ''' </summary>
    Protected Friend Sub New(ByVal parentBank As Bank)
        MyBase.New(Valvivio.DAL.JoinBankFloors.GetBankFloors(parentBank))
        addedRows = New Dictionary(Of Floor, DataRow)
        deletedRows = New Dictionary(Of Floor, DataRow)

        _CommsFloorRows = New List(Of DataRow)
        _getCommsAssTZPackages = False

        parent = parentBank
        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler

        For Each item In MyBase.Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
            AddHandler item.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    ''' <summary>
    ''' Wraps floors the caller supplies; they are also treated as already saved, with no join rows
    ''' created.
    ''' </summary>
    Protected Friend Sub New(ByVal parentBank As Bank, ByVal newFloors As ObservableCollection(Of Floor))
        MyBase.New(newFloors)
        addedRows = New Dictionary(Of Floor, DataRow)
        deletedRows = New Dictionary(Of Floor, DataRow)

        _CommsFloorRows = New List(Of DataRow)
        _getCommsAssTZPackages = False

        parent = parentBank

        AddHandler DAL.JoinBankFloors.RowAddedEvent, AddressOf RowAddedEventHandler
        AddHandler DAL.JoinBankFloors.RowDeletedEvent, AddressOf RowDeletedEventHandler

        For Each item In MyBase.Items
            AddHandler item.PropertyChanged, AddressOf ItemHasChanged
            AddHandler item.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
        Next
    End Sub

    Public Overloads Sub Add(ByVal item As Floor)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a floor")
        End If

        ' Checks for a re-added floor before the limit, so restoring a removed floor never counts
        ' against the maximum.
        If MyBase.Contains(item) Then
            Throw New ArgumentException("This floor already exists")
        End If

        If deletedRows.ContainsKey(item) Then
            'user has decided to add the item back
            deletedRows.Remove(item)
        Else
            If (parent.GetType Is GetType(Bank)) Then
                Dim maxFloorLimit As Integer = 16
                ' For example, a bank without EC1000 that already holds 16 floors rejects the
                ' 17th; with EC1000 the cap is 40.
                If (item.Parent.hasEC1000) Then maxFloorLimit = 40 Else maxFloorLimit = 16

                If MyBase.Items.Count = maxFloorLimit Then
                    Throw New ArgumentOutOfRangeException(Nothing, String.Format("{0} ({1})", Utils.GetResource("ReachedMaxFloors"), maxFloorLimit))
                End If

                ' The new join row is kept until Save; Remove or RejectChanges can reject it
                ' first.
                addedRows.Add(item, Valvivio.DAL.JoinBankFloors.Create(DirectCast(parent, Bank).ID, item.ID))
            End If
        End If

        AddHandler item.PropertyChanged, AddressOf ItemHasChanged
        AddHandler item.FloorRejectedEvent, AddressOf FloorRejectedEventHandler

        _getCommsAssTZPackages = True

        ' Handlers are attached before the base Add, which raises change notification, so the
        ' floor's events are already wired.
        MyBase.Add(item)
    End Sub

    ''' <summary>
    ''' Floors are numbered 1 to numberOfFloors; the floor cap still applies, so 20 floors for a
    ''' bank without EC1000 throw on the 17th.
    ''' </summary>
    Public Shared Function Create(ByVal parentBank As Bank, ByVal numberOfFloors As Integer) As FloorList
        Dim newFloors As New FloorList
        newFloors.parent = parentBank
        For floorCounter As Integer = 1 To numberOfFloors
            Dim newFloor As New Floor(parentBank, floorCounter)
            newFloors.Add(newFloor)
        Next
        Return newFloors
    End Function

    Public Overloads Sub Remove(ByVal item As Floor)
        If item Is Nothing Then
            Throw New ArgumentNullException(Nothing, "Please provide a floor")
        End If

        If Not Me.Contains(item) Then Return

        ' A floor added since the last save never reached the store, so its row is rejected rather
        ' than queued for deletion.
        If addedRows.ContainsKey(item) Then
            addedRows(item).RejectChanges() 'remove previously inserted row
            addedRows.Remove(item)
        Else
            If (parent.GetType Is GetType(Bank)) Then
                deletedRows.Add(item, Valvivio.DAL.JoinBankFloors.Find(DirectCast(parent, Bank).ID, item.ID))
            End If
        End If
        ' The cast calls the base Remove; calling Remove on Me would re-enter this overload.
        DirectCast(Me, Collection(Of Floor)).Remove(item)
    End Sub

    Protected Friend Overloads Sub Save(ByVal transaction As DbTransaction)
        ' Deleted floors are saved first, before the remaining floors and the join rows.
        For Each key As Floor In deletedRows.Keys
            key.Delete() 'this wil also update the status flag in server that the floor has been removed - necessary for the old comms
            key.Save(transaction)
        Next

        For Each item In MyBase.Items
            item.Save(transaction)
        Next

        If (parent.GetType Is GetType(Bank)) Then
            If addedRows.Count > 0 Then
                For Each row As DataRow In addedRows.Values
                    Valvivio.DAL.JoinBankFloors.Add(row)
                    Valvivio.DAL.JoinBankFloors.Save(row, transaction)

                Next
            End If
            ' Join rows are marked deleted here but not saved with the transaction here.
            For Each row As DataRow In deletedRows.Values
                Valvivio.DAL.JoinBankFloors.Delete(row)
            Next

            If _getCommsAssTZPackages = True Then
                ' Replaces, not appends to, the rows of an earlier Save that was not accepted.
                _CommsFloorRows = Comms.CreateAssignTZFloorPackageRows(CType(parent, Bank))

                'Add rows for first floor of CA150EVKX
                For Each ecu In CType(parent, Bank).ECUs.Where(Function(x) x.PanelType = PanelType.CA150EVKX)
                    _CommsFloorRows.Add(Comms.CreateConnectedMaskPackageRow(ecu))
                Next

                For Each r As DataRow In _CommsFloorRows
                    Valvivio.DAL.ServerPackage.Add(r)
                    Valvivio.DAL.ServerPackage.Save(r, transaction)
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marks every floor deleted and empties the list; join rows already queued by Remove are not
    ''' looked up again.
    ''' </summary>
    Friend Overloads Sub Delete()
        For Each item In MyBase.Items
            item.Delete()
            If (Not deletedRows.ContainsKey(item)) Then
                Dim deletedRow = Valvivio.DAL.JoinBankFloors.Find(DirectCast(parent, Bank).ID, item.ID)
                deletedRows.Add(item, deletedRow)
                'if the parent is a bank, remember to remove the row too, otherwise will be stuck in the parent bank
                If (TypeOf (parent) Is Bank) Then
                    Valvivio.DAL.JoinBankFloors.Delete(deletedRow)
                End If
            End If
        Next
        ' Floors leave the list but stay as keys of deletedRows, so a later Save or AcceptChanges
        ' still reaches them.
        MyBase.ClearItems()
    End Sub

    Friend Overloads Sub AcceptChanges()
        For Each key As Floor In deletedRows.Keys
            key.AcceptChanges()
        Next

        For Each item In MyBase.Items
            item.AcceptChanges()
        Next

        If (parent.GetType Is GetType(Bank)) Then
            ' Nothing values come from failed lookups and are skipped.
            Valvivio.DAL.JoinBankFloors.AcceptChanges(deletedRows.Values.Where(Function(r) r IsNot Nothing).ToArray)
            Valvivio.DAL.JoinBankFloors.AcceptChanges(addedRows.Values.Where(Function(r) r IsNot Nothing).ToArray)
            For Each r As DataRow In _CommsFloorRows
                Valvivio.DAL.ServerPackage.AcceptChanges(r)
            Next
            ' The comms flag and rows reset only for a bank parent; the tracking dictionaries
            ' clear in every case.
            _getCommsAssTZPackages = False
            _CommsFloorRows.Clear()
        End If
        addedRows.Clear()
        deletedRows.Clear()
    End Sub

    ''' <summary>
    ''' The refreshing flag silences ItemChanged while the data layer repopulates floors and join
    ''' rows.
    ''' </summary>
    Friend Overloads Sub Refresh(Optional ByVal keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing)
        _isRefreshing = True
        Valvivio.DAL.Floor.Populate(parent.ID, keepChanges, modifiedIDs)
        ' The last argument is True only for a non-empty modifiedIDs list.
        Valvivio.DAL.JoinBankFloors.Populate(parent.id, keepChanges, (Not modifiedIDs Is Nothing AndAlso modifiedIDs.Count > 0))
        CheckForChanges()
        _isRefreshing = False
    End Sub

    Friend Overloads Sub CheckForChanges()
        For Each item In MyBase.Items
            item.CheckForChanges()
        Next
    End Sub

    Public Overloads Sub RejectChanges()
        ' Added floors leave before removed ones return, and a floor is never in both
        ' dictionaries, since Add takes a re-added floor out of deletedRows.
        For Each item In addedRows
            ' Detached rows are skipped because they hold no changes to reject.
            If item.Value IsNot Nothing AndAlso item.Value.RowState <> DataRowState.Detached Then
                item.Value.RejectChanges()
            End If
            item.Key.RejectChanges()
            DirectCast(Me, Collection(Of Floor)).Remove(item.Key)
        Next
        addedRows.Clear()

        For Each item In deletedRows
            If item.Value IsNot Nothing AndAlso item.Value.RowState <> DataRowState.Detached Then
                item.Value.RejectChanges()
            End If
            DirectCast(Me, Collection(Of Floor)).Add(item.Key)
        Next
        deletedRows.Clear()

        For Each r As DataRow In _CommsFloorRows
            Valvivio.DAL.ServerPackage.RejectChanges(r)
        Next
        _getCommsAssTZPackages = False
        _CommsFloorRows.Clear()

        ' Runs last so that restored floors also roll back their own edits.
        For Each item In MyBase.Items
            item.RejectChanges()
        Next
    End Sub

    ''' <summary>
    ''' Fired for rows added outside this list; the base Add skips the floor cap and join-row
    ''' tracking, and the ID check stops a floor being added twice.
    ''' </summary>
    Private Sub RowAddedEventHandler(ByVal bankID As Guid, ByVal floorID As Guid, ByVal floorRow As DataRow)
        If bankID.Equals(parent.id) Then
            If (Not floorRow Is Nothing) Then
                'Find the floor
                Dim foundItem = Me.Items.FirstOrDefault(Function(x) x.ID = floorID)
                If (foundItem Is Nothing) Then
                    Dim newFloor As New Floor(floorRow, CType(parent, Bank))
                    AddHandler newFloor.PropertyChanged, AddressOf ItemHasChanged
                    AddHandler newFloor.FloorRejectedEvent, AddressOf FloorRejectedEventHandler
                    DirectCast(Me, Collection(Of Floor)).Add(newFloor)
                End If
            End If
        End If
    End Sub

    Private Sub RowDeletedEventHandler(ByVal bankID As Guid, ByVal floorID As Guid)
        If bankID.Equals(parent.id) Then
            Dim index As Integer = Me.Items.ToList.FindIndex(Function(x) x.ID.Equals(floorID))

            If index >= 0 Then
                ' RemoveAt is not overridden here, so no join row is queued for deletion.
                Me.RemoveAt(index)
            End If
        End If
    End Sub

    ''' <summary>
    ''' A floor that rejects its own changes leaves the list without a queued join-row deletion.
    ''' </summary>
    Private Sub FloorRejectedEventHandler(ByVal item As Floor)
        DirectCast(Me, Collection(Of Floor)).Remove(item)
    End Sub

    Public Event ItemChanged(ByVal sender As Floor)
    Private _isRefreshing As Boolean
    Private Sub ItemHasChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        ' Matches by substring, so any property whose name contains Status, such as a name like
        ' DoorStatus, is ignored and raises nothing.
        If Not _isRefreshing AndAlso Not e.PropertyName.Contains("Status") And Not e.PropertyName.Contains("ActiveCardCount") And Not e.PropertyName.Contains("InactiveCardCount") AndAlso Not e.PropertyName.Contains("LastRefreshed") AndAlso Not e.PropertyName.Contains("SignalStrength") AndAlso Not e.PropertyName.Contains("LockDownStatus") AndAlso Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso Not e.PropertyName.Contains("NetworkStatus") AndAlso Not e.PropertyName.Contains("Dirty") AndAlso Not e.PropertyName.Contains("BatteryStatus") AndAlso Not e.PropertyName.Contains("BatteryVoltage") Then
            RaiseEvent ItemChanged(CType(sender, Floor))

            'Add comms package for associated timezone
            If e.PropertyName = "AssignedTimeZone" OrElse e.PropertyName = "DestinationFrontOnMode" OrElse e.PropertyName = "DestinationRearOnMode" OrElse e.PropertyName = "DestinationFrontOffMode" OrElse e.PropertyName = "DestinationRearOffMode" Then
                _getCommsAssTZPackages = True
            End If
        End If
    End Sub

End Class
