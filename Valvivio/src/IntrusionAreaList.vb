''' <summary>
''' Keeps an observable list of intrusion areas owned by an ICU, a panel or a Present3, and records
''' additions and removals as pending until they are saved. For a Present3 owner, Add and Remove
''' create or look up join rows, store them in _addedRows and _deletedRows, raise the shared
''' assignment events and mark the owner changed. Save writes those rows inside the caller's
''' transaction and adds one history entry for additions and one for removals; AcceptChanges or
''' RejectChanges then commits or undoes them and clears the pending state. For an ICU owner, Save
''' deletes and saves the area objects themselves. The constructors subscribe to item
''' PropertyChanged and to DAL events, so rows added elsewhere reach the list through OnAreaChanged,
''' AreaAdded and AreaRemoved.
''' </summary>
Public Class IntrusionAreaList
    Inherits Valvivio.HelperClasses.MTObservableCollection(Of IntrusionArea)
    ''' <summary>
    ''' Owner set by the constructors. Save, Refresh, RejectChanges and AcceptChanges compare its
    ''' exact runtime type with ICU or Present3, so a subclass of either takes neither branch.
    ''' </summary>
    Dim _parent As Object
    ''' <summary>
    ''' Maps each area added since the last accept to the join row created for it. Rejecting that
    ''' row undoes the assignment.
    ''' </summary>
    Private _addedRows As New Dictionary(Of IntrusionArea, DataRow)
    ''' <summary>
    ''' Maps each area removed since the last accept to its join row or area row. Delete stores
    ''' Nothing as the value.
    ''' </summary>
    Private _deletedRows As New Dictionary(Of IntrusionArea, DataRow)
    ''' <summary>
    ''' Highest row version read by Refresh for an ICU owner. It is passed to every area's
    ''' CheckForChanges.
    ''' </summary>
    Dim maxRowVersion As Long

    Public Event ItemChanged(sender As Object)
    Friend Event ListChanged(sender As Object)
    ''' <summary>
    ''' These events are Shared, so every list raises the same events and subscribers can only tell
    ''' lists apart by the IDs passed.
    ''' </summary>
    Friend Shared Event P3AreaAssignmentAdded(present3ID As Guid, intrusionAreaID As Guid, icuID As Guid)
    Friend Shared Event P3AreaAssignmentRemoved(present3ID As Guid, intrusionAreaID As Guid, icuID As Guid)

    ''' <summary>
    ''' Each history entry is built on the first Save that has removals or additions, and it is kept
    ''' until AcceptChanges or RejectChanges. A second Save before then saves the existing entry
    ''' again and does not rebuild its text.
    ''' </summary>
    Dim _deletedSystemTransaction As SystemTransaction
    Dim _addedSystemTransaction As SystemTransaction

#Region "Constructor"
    ''' <summary>
    ''' Leaves _parent unset and subscribes only to the area table's row events.
    ''' </summary>
    Protected Friend Sub New()
        MyBase.New()
        For Each item As Valvivio.IntrusionArea In Me.Items
            AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ItemWasChanged)
        Next
        AddHandler DAL.IntrusionArea.AreaChanged, New EventHandler(Of DataRowChangeEventArgs)(AddressOf OnAreaChanged)
    End Sub

    ''' <summary>
    ''' Wraps a ready-made collection for an ICU; Create uses this. None of the items are recorded
    ''' as pending additions.
    ''' </summary>
    Protected Friend Sub New(icu As ICU, newIntrusionAreas As ObjectModel.ObservableCollection(Of IntrusionArea))
        MyBase.New(newIntrusionAreas)
        _parent = icu

        For Each item As Valvivio.IntrusionArea In Me.Items
            AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ItemWasChanged)
        Next
        AddHandler DAL.IntrusionArea.AreaChanged, New EventHandler(Of DataRowChangeEventArgs)(AddressOf OnAreaChanged)
    End Sub

    ''' <summary>
    ''' Loads the panel's areas through the DAL, then hooks each one like the other constructors.
    ''' </summary>
    Protected Friend Sub New(panel As Panel)
        MyBase.New(DAL.IntrusionArea.GetIntrusionAreas(panel))
        _parent = panel
        For Each item As Valvivio.IntrusionArea In Me.Items
            AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ItemWasChanged)
        Next
        AddHandler DAL.IntrusionArea.AreaChanged, New EventHandler(Of DataRowChangeEventArgs)(AddressOf OnAreaChanged)
    End Sub

    ''' <summary>
    ''' Loads the areas assigned to the Present3 through the join table. This constructor subscribes
    ''' to the join events rather than AreaChanged, so new rows in the area table do not reach this
    ''' list.
    ''' </summary>
    Protected Friend Sub New(p3 As Present3)
        MyBase.New(DAL.JoinPresent3IntrusionAreas.GetPresent3IntrusionAreas(p3))
        _parent = p3

        If Me.Items.Count <> 0 Then
            For Each item As Valvivio.IntrusionArea In Me.Items
                AddHandler item.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ItemWasChanged)

            Next

        End If
        AddHandler DAL.JoinPresent3IntrusionAreas.P3AreaAssignmentAdded, New DAL.JoinPresent3IntrusionAreas.P3AreaAssignmentAddedEventHandler(AddressOf AreaAdded)
        AddHandler DAL.JoinPresent3IntrusionAreas.P3AreaAssignmentRemoved, New DAL.JoinPresent3IntrusionAreas.P3AreaAssignmentRemovedEventHandler(AddressOf AreaRemoved)
    End Sub
#End Region

    ''' <summary>
    ''' Any call that binds to this Object overload throws.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As Object)
        Throw New InvalidOperationException("Cannot add area to an ICU")
    End Sub

    '' Deletes all areas from this list.  
    Friend Overloads Sub Delete()
        ' Each area is recorded in _deletedRows with no row, so AcceptChanges and RejectChanges
        ' still see it. Dictionary.Add throws ArgumentException for an area that is already
        ' recorded.
        For Each Item As IntrusionArea In Me.Items
            _deletedRows.Add(Item, Nothing)
            Item.Delete()
        Next
        ' MyBase.ClearItems runs the base implementation directly, so this class's ClearItems
        ' override does not record the areas a second time.
        MyBase.ClearItems()
    End Sub

    ''' <summary>
    ''' Inside this method, _parent is the optional parameter, which hides the field. Callers must
    ''' therefore pass the owning Present3, and the ICU check tests that argument.
    ''' </summary>
    Public Overloads Sub Add(ByVal item As IntrusionArea, Optional _parent As Object = Nothing, Optional icu As Object = Nothing)
        If TypeOf _parent Is ICU Then
            Throw New InvalidOperationException("You cannot add items to this list")
        End If

        ' Re-adding an area that was removed since the last accept rejects its stored row, which
        ' restores the old assignment instead of creating a second join row.
        If _deletedRows.ContainsKey(item) Then
            _deletedRows(item).RejectChanges()
            _deletedRows.Remove(item)
            MyBase.Add(item)
        Else
            If Not _addedRows.ContainsKey(item) Then
                ' The third ID, item.Parent.ID, is the ICU that owns the area.
                _addedRows.Add(item, DAL.JoinPresent3IntrusionAreas.Create(_parent.ID, item.ID, item.Parent.ID))
                RaiseEvent P3AreaAssignmentAdded(_parent.ID, item.ID, item.Parent.ID)

                ' The DirectCast throws InvalidCastException unless the argument is a Present3.
                DirectCast(_parent, Present3).ChildChanged()
            End If

            MyBase.Add(item)
        End If

        ' ItemChanged is raised on every call that gets past the ICU check.
        RaiseEvent ItemChanged(item)
    End Sub

    ''' <summary>
    ''' Undoes Add where it can. An area added since the last accept has its new join row rejected
    ''' and is removed without events. Any other area has its existing join row looked up and
    ''' recorded, and is then removed. An area already pending removal is not removed again.
    ''' </summary>
    Public Overloads Sub Remove(ByVal item As IntrusionArea, Optional _parent As Object = Nothing, Optional icu As Object = Nothing)
        If TypeOf _parent Is ICU Then
            Throw New InvalidOperationException("You cannot remove items from this list")
        End If

        If _addedRows.ContainsKey(item) Then
            _addedRows(item).RejectChanges()
            _addedRows.Remove(item)

            MyBase.RemoveItem(Me.IndexOf(item))
        ElseIf Not _deletedRows.ContainsKey(item) Then
            _deletedRows.Add(item, DAL.JoinPresent3IntrusionAreas.Find(_parent.id, item.ID))
            RaiseEvent P3AreaAssignmentRemoved(_parent.ID, item.ID, item.Parent.ID)

            ' ListChanged is raised only on this path, not when a pending addition is undone.
            RaiseEvent ListChanged(Me)
            DirectCast(_parent, Present3).ChildChanged()
            MyBase.RemoveItem(Me.IndexOf(item))
        End If

        RaiseEvent ItemChanged(item)
    End Sub

#Region "Database Methods"
    ''' <summary>
    ''' Writes pending work inside the caller's transaction but leaves the pending state in place;
    ''' AcceptChanges after commit, or RejectChanges, clears it.
    ''' </summary>
    Protected Friend Sub Save(transaction As DbTransaction)
        Dim parentType = _parent.GetType

        If parentType = GetType(ICU) Then
            'Get rid of any deleted areas
            For Each area As IntrusionArea In _deletedRows.Keys
                area.Delete()
                area.Save(transaction)
            Next
            'Save each area in the list
            For Each Area As IntrusionArea In Me.Items
                Area.Save(transaction)
            Next
        ElseIf parentType = GetType(Present3) Then
            Dim removedAreasSB As New Text.StringBuilder
            Dim removedAreas As New List(Of IntrusionArea)

            If _deletedRows.Count > 0 Then
                removedAreasSB.Append($"Intrusion areas removed from Present 3 settings:{Environment.NewLine}")
                For Each kvp In _deletedRows
                    removedAreasSB.AppendLine(kvp.Key.ToString)
                    removedAreas.Add(kvp.Key)

                    ' Each join row is deleted first and then saved, so the removal reaches the
                    ' database within the same transaction.
                    DAL.JoinPresent3IntrusionAreas.Delete(kvp.Value)
                    DAL.JoinPresent3IntrusionAreas.Save(kvp.Value, transaction)
                Next

                If _deletedSystemTransaction Is Nothing Then
                    Dim deletedParameters As New List(Of Object)
                    ' The cast chain requires the Present3's Parent to be a Reader, whose Parent
                    ' is an ACU, whose Parent is a Site; any other shape throws
                    ' InvalidCastException. The parameters are the reader followed by the affected
                    ' areas.
                    deletedParameters.Add(DirectCast(DirectCast(_parent, Present3).Parent, Reader))
                    deletedParameters.AddRange(removedAreas)
                    _deletedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, deletedParameters, Nothing,
                                                                                        DirectCast(DirectCast(DirectCast(DirectCast(_parent, Present3).Parent, Reader).Parent, ACU).Parent, Site),
                                                                                        removedAreasSB.ToString, "")
                End If
            End If

            If _addedRows.Count > 0 Then
                Dim addedAreasSB As New Text.StringBuilder
                Dim addedAreas As New List(Of IntrusionArea)
                ' Example: after adding areas A and B, the text is the heading line followed by
                ' A.ToString and B.ToString on their own lines, and two join rows are added and
                ' saved.
                addedAreasSB.Append($"Intrusion areas added to Present 3 settings:{Environment.NewLine}")
                For Each kvp In _addedRows
                    addedAreasSB.AppendLine(kvp.Key.ToString)
                    addedAreas.Add(kvp.Key)

                    DAL.JoinPresent3IntrusionAreas.Add(kvp.Value)
                    DAL.JoinPresent3IntrusionAreas.Save(kvp.Value, transaction)
                Next

                If _addedSystemTransaction Is Nothing Then
                    Dim addedParameters As New List(Of Object)
                    addedParameters.Add(DirectCast(DirectCast(_parent, Present3).Parent, Reader))
                    addedParameters.AddRange(addedAreas)
                    _addedSystemTransaction = PropertyHistory.CreateSystemTransaction(Enums.SystemTransactionType.Updated, addedParameters, Nothing,
                                                                                        DirectCast(DirectCast(DirectCast(DirectCast(_parent, Present3).Parent, Reader).Parent, ACU).Parent, Site),
                                                                                        addedAreasSB.ToString, "")
                End If
            End If

            ' Both history entries are saved after all join rows, with the removal entry first.
            If _deletedSystemTransaction IsNot Nothing Then _deletedSystemTransaction.Save(transaction)
            If _addedSystemTransaction IsNot Nothing Then _addedSystemTransaction.Save(transaction)

        End If

    End Sub

    'Have the DAL read the areas from the database and then re-populate this list
    Friend Sub Refresh(Optional keepChanges As Boolean = False, Optional modifiedIDs As List(Of Guid) = Nothing, Optional present3ID As Guid = Nothing)
        Dim parentType = _parent.GetType

        If parentType = GetType(ICU) Then
            ' Unless changes are kept, pending edits are discarded before repopulating, so
            ' reloaded rows are not mixed with local ones.
            If Not keepChanges Then
                Me.RejectChanges()
            End If

            ' The max row version is read before Populate, and CheckForChanges then compares each
            ' area against it.
            maxRowVersion = DAL.IntrusionArea.GetMaxRowVersion(CType(_parent, ICU).ID)
            DAL.IntrusionArea.Populate(CType(_parent, ICU).ID, keepChanges, modifiedIDs)
            Me.CheckForChanges()
        ElseIf parentType = GetType(Present3) Then
            Dim parentID = CType(_parent, Present3).ID
            DAL.JoinPresent3IntrusionAreas.Populate(parentID, keepChanges, CType(_parent, Present3).WasModified)
            ' When changes are kept, join rows still in the Added state are registered again in
            ' _addedRows, so a later Save or RejectChanges still handles them.
            If keepChanges And CType(_parent, Present3).WasModified Then
                For Each item As Valvivio.IntrusionArea In Me.Items
                    If Not _addedRows.ContainsKey(item) Then
                        Dim row = DAL.JoinPresent3IntrusionAreas.Find(parentID, item.ID)
                        If row IsNot Nothing AndAlso row.RowState = DataRowState.Added Then
                            _addedRows.Add(item, row)
                        End If
                    End If
                Next
            End If
        End If
    End Sub


    ''' <summary>
    ''' Passes the version from the last ICU Refresh to each area; before any Refresh it is zero.
    ''' </summary>
    Friend Sub CheckForChanges()
        For Each Area As IntrusionArea In Me.Items
            Area.CheckForChanges(maxRowVersion)
        Next
    End Sub

    ''' <summary>
    ''' Accepts removed areas, then current areas, then, for a Present3 owner, both sets of join
    ''' rows. After that it clears the pending maps and drops the history entries, so the next edit
    ''' starts fresh.
    ''' </summary>
    Friend Sub AcceptChanges()
        For Each item As IntrusionArea In _deletedRows.Keys
            item.AcceptChanges()
        Next
        For Each area As IntrusionArea In Me.Items
            area.AcceptChanges()
        Next

        If _parent.GetType = GetType(Present3) Then
            DAL.JoinPresent3IntrusionAreas.AcceptChanges(_addedRows.Values.ToArray)
            DAL.JoinPresent3IntrusionAreas.AcceptChanges(_deletedRows.Values.ToArray)
        End If

        _addedRows.Clear()
        _deletedRows.Clear()

        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.AcceptChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.AcceptChanges()
            _addedSystemTransaction = Nothing
        End If
    End Sub

    Public Sub RejectChanges()
        Dim parentType = _parent.GetType

        ' For an ICU owner, _addedRows is left untouched, and restored areas are appended at the
        ' end rather than at their old positions.
        If parentType = GetType(ICU) Then
            For Each item As Valvivio.IntrusionArea In Me.Items
                item.RejectChanges()
            Next
            For Each area As IntrusionArea In _deletedRows.Keys
                area.RejectChanges()
                MyBase.InsertItem(MyBase.Items.Count, area)
            Next
            _deletedRows.Clear()


        ElseIf parentType = GetType(Present3) Then
            'This is to remove all areas that were newly added and subsequently undone
            For Each item As Valvivio.IntrusionArea In _addedRows.Keys.ToList
                _addedRows(item).RejectChanges()
                MyBase.Remove(item)
            Next

            For Each kvp In _deletedRows
                kvp.Value.RejectChanges()
                MyBase.InsertItem(MyBase.Items.Count, kvp.Key)
            Next
            _addedRows.Clear()
            _deletedRows.Clear()
        End If

        ' History entries are rejected and dropped for any owner type.
        If _deletedSystemTransaction IsNot Nothing Then
            _deletedSystemTransaction.RejectChanges()
            _deletedSystemTransaction = Nothing
        End If
        If _addedSystemTransaction IsNot Nothing Then
            _addedSystemTransaction.RejectChanges()
            _addedSystemTransaction = Nothing
        End If
    End Sub

    Private Sub ItemWasChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        ' Contains matches substrings, so "Status" already covers LockDownStatus, NetworkStatus
        ' and BatteryStatus, and "SignalStrength" covers SignalStrengthDecibels. Any property
        ' whose name contains one of these strings is ignored.
        If Not e.PropertyName.Contains("Status") And
           Not e.PropertyName.Contains("ActiveCardCount") And
           Not e.PropertyName.Contains("InactiveCardCount") AndAlso
           Not e.PropertyName.Contains("LastRefreshed") AndAlso
           Not e.PropertyName.Contains("SignalStrength") AndAlso
           Not e.PropertyName.Contains("LockDownStatus") AndAlso
           Not e.PropertyName.Contains("NetworkStatus") AndAlso
           Not e.PropertyName.Contains("Dirty") AndAlso
           Not e.PropertyName.Contains("SignalStrengthDecibels") AndAlso
           Not e.PropertyName.Contains("BatteryStatus") AndAlso
           Not e.PropertyName.Contains("BatteryVoltage") Then
            RaiseEvent ItemChanged(sender)
        End If
    End Sub

    ''' <summary>
    ''' Clearing a Present3 list undoes pending additions, records every other area for removal with
    ''' its join row, and raises the Shared removal event for each. Unlike Remove, it does not raise
    ''' ListChanged or call ChildChanged.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        If TypeOf (_parent) Is Present3 Then
            For Each item As IntrusionArea In Me.Items
                If _addedRows.ContainsKey(item) Then
                    _addedRows(item).RejectChanges()
                    _addedRows.Remove(item)
                Else
                    _deletedRows.Add(item, DAL.JoinPresent3IntrusionAreas.Find(_parent.id, item.ID))
                End If

                RaiseEvent P3AreaAssignmentRemoved(_parent.id, item.ID, item.Parent.ID)
            Next

        Else
            'If this is an ICU list, then all the areas will be deleted from the panel
            For Each area As IntrusionArea In Me.Items
                ' For an ICU list, the area table row is stored instead of a join row, and
                ' ItemChanged is raised for each area.
                _deletedRows.Add(area, DAL.IntrusionArea.Find(area.ID))
                RaiseEvent ItemChanged(area)
            Next
        End If
        MyBase.ClearItems()
    End Sub

#End Region

#Region "Shared Methods"
    ''' <summary>
    ''' Builds areas numbered 1 to numAreas; for example, 3 gives areas 1, 2 and 3, and zero or less
    ''' gives an empty list.
    ''' </summary>
    Public Shared Function Create(ByVal icu As Valvivio.ICU, ByVal numAreas As Integer) As IntrusionAreaList
        Dim list As New ObjectModel.ObservableCollection(Of IntrusionArea)
        For i As Integer = 1 To numAreas
            list.Add(New Valvivio.IntrusionArea(icu, i))
        Next

        Return New IntrusionAreaList(icu, list)
    End Function

    ''' <summary>
    ''' Handles the DAL join-removal event only when the owner is the Present3 whose ID matches. An
    ''' area still in the list loses any pending addition and is removed. An area that is only
    ''' pending removal has its row rejected and its removal forgotten.
    ''' </summary>
    Private Sub AreaRemoved(parentID As Guid, areaID As Guid, icuID As Guid)
        If _parent Is Nothing Then Return

        Dim parentControllerID As Guid
        ' parentControllerID stays Guid.Empty for any other owner type, and the type test below
        ' excludes those owners as well.
        If _parent.GetType() = GetType(Present3) Then
            parentControllerID = _parent.id
        End If
        If Equals(parentControllerID, parentID) AndAlso _parent.GetType() = GetType(Present3) Then
            Dim item = Me.Items.FirstOrDefault(Function(x) Equals(x.ID, areaID))
            If item IsNot Nothing Then
                If _addedRows.ContainsKey(item) Then
                    _addedRows(item).RejectChanges()
                    _addedRows.Remove(item)
                End If
                MyBase.RemoveItem(Me.IndexOf(item))
            Else
                item = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, areaID))
                If item IsNot Nothing Then
                    _deletedRows(item).RejectChanges()
                    _deletedRows.Remove(item)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles the DAL join-addition event for a matching owner. If the owner's ArmAreas already
    ''' holds the area, only its pending-addition entry is dropped, and its row is not rejected.
    ''' Otherwise any pending removal is forgotten, and the site's ICUs are searched so that the
    ''' first one holding the area supplies the item to append.
    ''' </summary>
    Private Sub AreaAdded(parentID As Guid, areaID As Guid, icuID As Guid)
        If Equals(parentID, _parent.ID) Then
            Dim IntrusionArea As Valvivio.IntrusionArea = Nothing
            IntrusionArea = CType(_parent, Present3).ArmAreas.FirstOrDefault(Function(x) Equals(x.ID, areaID))

            If IntrusionArea IsNot Nothing Then
                If _addedRows.ContainsKey(IntrusionArea) Then
                    _addedRows.Remove(IntrusionArea)
                End If
            Else
                IntrusionArea = _deletedRows.Keys.FirstOrDefault(Function(x) Equals(x.ID, areaID))
                If IntrusionArea IsNot Nothing Then
                    _deletedRows.Remove(IntrusionArea)
                End If

                ' _parent.parent.parent.parent is resolved by late binding on Object; Save's casts
                ' show this chain as Present3, Reader, ACU, Site.
                Dim ICUs As New List(Of ICU)(CType(_parent.parent.parent.parent, Site).Panels.Where(Function(p) p.GetType() = GetType(ICU)).Select(Function(p) DirectCast(p, Valvivio.ICU)))

                For Each icu In ICUs
                    IntrusionArea = icu.Areas.FirstOrDefault(Function(x) Equals(x.ID, areaID))
                    If IntrusionArea IsNot Nothing Then
                        MyBase.InsertItem(MyBase.Items.Count, IntrusionArea)
                        Exit For
                    End If
                Next

            End If
        End If

    End Sub
#End Region

    Public Function AllAreaDisarmed() As Boolean
        ' The DAL receives only the owner's ID, not the items in this list.
        Return DAL.IntrusionArea.AllDisarmed(_parent.id)
    End Function

    ''' <summary>
    ''' Used to handle the changes in the datatable.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub OnAreaChanged(sender As Object, e As DataRowChangeEventArgs)
        'Check to make sure it's an Added change
        If e.Action = DataRowAction.Add Then
            If e.Row.RowState = DataRowState.Unchanged Then
                'This was changed by someone else and it is still unchanged in this thread (not a deleted and undone row)
                If Equals(e.Row.Item("Panel_ID"), _parent.ID) Then
                    'Check this Intrusion Area list since we've already checked that the new area was added to the database.
                    Dim item As IntrusionArea = Me.FirstOrDefault(Function(x) Equals(x.ID, e.Row.Item("ID")))
                    If item Is Nothing Then
                        'The item was not found in this list.  Add it.
                        Dim newArea As New IntrusionArea(e.Row, CType(_parent, ICU))
                        ' The new area gets the same PropertyChanged hookup as the loaded items
                        ' and is appended without being recorded as a pending addition. CType
                        ' throws unless the owner is an ICU.
                        AddHandler newArea.PropertyChanged, New System.ComponentModel.PropertyChangedEventHandler(AddressOf ItemWasChanged)
                        MyBase.Add(newArea)
                    End If
                End If
            End If
        End If
    End Sub

End Class
