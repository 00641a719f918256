' Keeps the report page's device lists in step with CurrentReport.DeviceFilters, in both
' directions. When a list finishes loading, its DataLoaded handler calls the matching Update
' method, which clears the list's selection and reselects the rows that have a filter. When the
' user changes a selection, the SelectionChanged handler removes a filter for each deselected row
' and creates one, tagged with that list's ReportFilterType, for each newly selected row that has
' none. Each list has its own Updating flag, which is set while its Update method runs so that
' selection changes made by code are not written back as filter edits.
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.Data
Imports Telerik.Windows.Data

Imports Valvivio.Enums

Partial Public Class TransactionReportPage
    Inherits Page

    ''' <summary>
    ''' Makes the door list's selection match the report's device filters. A row is selected when
    ''' some filter's Filter_ID equals the row's ID.
    ''' </summary>
    Private Sub UpdateEPlexDoorGridView()
        ' Update methods may run before the grid exists; in that case there is nothing to sync.
        ' CurrentReport and its DeviceFilters must already be non-null, because Count is read
        ' below without a check.
        If EPlexDoorGridView Is Nothing Then Exit Sub

        ' Raised before any selection change, so selection handlers that check this flag return at
        ' once instead of treating these code-driven changes as user edits.
        UpdatingEPlexDoors = True

        ' Clearing first means rows whose filters were removed end up unselected. It also means
        ' that with no filters or no rows the grid is simply left empty.
        EPlexDoorGridView.UnselectAll()
        ' Each row costs one scan of the filter list, so 50 rows and 4 filters take up to 200
        ' comparisons.
        If CurrentReport.DeviceFilters.Count > 0 AndAlso EPlexDoorGridView.Items.Count > 0 Then
            For Each ePlexDoor As DataRowView In EPlexDoorGridView.Items
                ' The ID column must hold a Guid; the CType fails on any other value, including a
                ' null cell.
                Dim ID = CType(ePlexDoor.Item("ID"), Guid)

                ' Only Filter_ID is compared, not the filter type, so any filter with this ID selects
                ' the row whatever list created it.
                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    EPlexDoorGridView.SelectedItems.Add(ePlexDoor)
                End If
            Next
        End If

        ' Lowered only after every row has been handled, so later user clicks are recorded as
        ' filter edits again.
        UpdatingEPlexDoors = False
    End Sub

    ''' <summary>
    ''' Reselects rows from the saved filters each time the grid's data is (re)loaded, since a fresh
    ''' load starts with no selection.
    ''' </summary>
    Private Sub BestDoorGridView_DataLoaded(sender As Object, e As EventArgs) Handles BestDoorGridView.DataLoaded
        ' With no report loaded, there are no filters to show, so the selection is left as it is.
        If CurrentReport Is Nothing Then Exit Sub
        UpdateBestDoorGridView()
    End Sub

    ''' <summary>
    ''' Turns a user's selection change into filter edits. For example, moving from row A to row B
    ''' gives RemovedItems {A} and AddedItems {B}, so A's filter is removed and a BestDoor filter
    ''' for B is created.
    ''' </summary>
    Private Sub BestDoorGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles BestDoorGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        ' This is set while UpdateBestDoorGridView rebuilds the selection. Without this exit, its
        ' UnselectAll would remove every filter whose row is shown here.
        If UpdatingBestDoors Then Exit Sub

        ' Removals are applied before additions, so a row that is deselected and then reselected
        ' in the same event still ends with a filter.
        For Each bestDoor As DataRowView In e.RemovedItems
            Dim id = CType(bestDoor.Item("ID"), Guid)
            ' Find returns the first match only. If two filters share this Filter_ID, one is still
            ' left after the removal.
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        ' A filter for this ID created from another list counts as existing, because only
        ' Filter_ID is matched, so no second filter with the same ID is added.
        For Each bestDoor As DataRowView In e.AddedItems
            Dim id = CType(bestDoor.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then             'If filter doesn't exist add it in
                ' The new filter keeps the row ID together with the list's type, and the report
                ' uses that pair as its device filter.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.BestDoor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Follows the same pattern as UpdateEPlexDoorGridView, but uses the door list and its own
    ''' UpdatingBestDoors flag.
    ''' </summary>
    Private Sub UpdateBestDoorGridView()
        If BestDoorGridView Is Nothing Then Exit Sub

        UpdatingBestDoors = True

        ' UnselectAll raises SelectionChanged with every selected row removed; the flag set just
        ' above stops that from deleting filters.
        BestDoorGridView.UnselectAll()
        If CurrentReport.DeviceFilters.Count > 0 AndAlso BestDoorGridView.Items.Count > 0 Then
            For Each bestDoor As DataRowView In BestDoorGridView.Items
                Dim ID = CType(bestDoor.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    BestDoorGridView.SelectedItems.Add(bestDoor)
                End If
            Next
        End If

        ' If this line is skipped, BestDoorGridView_SelectionChanged keeps returning early and
        ' user selections stop reaching the report.
        UpdatingBestDoors = False
    End Sub

    ''' <summary>
    ''' Same reload step as for the door list, applied to auxiliary outputs.
    ''' </summary>
    Private Sub AuxiliaryOutputGridView_DataLoaded(sender As Object, e As EventArgs) Handles AuxiliaryOutputGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdateAuxiliaryOutputGridView()
    End Sub

    ''' <summary>
    ''' The same remove-then-add steps as the door list, but new filters are tagged AuxiliaryOutput.
    ''' </summary>
    Private Sub AuxiliaryOutputGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles AuxiliaryOutputGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        ' This stops the clearing and reselecting done in UpdateAuxiliaryOutputGridView from being
        ' turned into filter edits.
        If UpdatingAuxiliaryOutputs Then Exit Sub

        For Each auxiliaryOutput As DataRowView In e.RemovedItems
            Dim id = CType(auxiliaryOutput.Item("ID"), Guid)
            ' As with the doors, only the first filter with this Filter_ID is removed, whatever
            ' its type.
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each auxiliaryOutput As DataRowView In e.AddedItems
            Dim id = CType(auxiliaryOutput.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' This only runs when no filter of any type has this ID yet.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.AuxiliaryOutput)
            End If
        Next
    End Sub

    ''' <summary>
    ''' This rebuilds the auxiliary output selection from the report's filters, under the
    ''' UpdatingAuxiliaryOutputs flag.
    ''' </summary>
    Private Sub UpdateAuxiliaryOutputGridView()
        If AuxiliaryOutputGridView Is Nothing Then Exit Sub

        UpdatingAuxiliaryOutputs = True

        AuxiliaryOutputGridView.UnselectAll()
        If CurrentReport.DeviceFilters.Count > 0 AndAlso AuxiliaryOutputGridView.Items.Count > 0 Then
            For Each auxiliaryOutput As DataRowView In AuxiliaryOutputGridView.Items
                Dim ID = CType(auxiliaryOutput.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    AuxiliaryOutputGridView.SelectedItems.Add(auxiliaryOutput)
                End If
            Next
        End If

        UpdatingAuxiliaryOutputs = False
    End Sub

    ''' <summary>
    ''' This reapplies saved input filters after the input list loads.
    ''' </summary>
    Private Sub InputGridView_DataLoaded(sender As Object, e As EventArgs) Handles InputGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdateInputGridView()
    End Sub

    ''' <summary>
    ''' Turns input selection changes into filter edits; new filters are tagged Input.
    ''' </summary>
    Private Sub InputGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles InputGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        ' Set while UpdateInputGridView rewrites the selection, so those changes are ignored here.
        If UpdatingInputs Then Exit Sub

        For Each inputs As DataRowView In e.RemovedItems
            Dim id = CType(inputs.Item("ID"), Guid)
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each inputs As DataRowView In e.AddedItems
            Dim id = CType(inputs.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' With no filter for this ID in any list, an Input filter is created.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Input)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the input list's selection from DeviceFilters, and needs CurrentReport and
    ''' DeviceFilters to be non-null.
    ''' </summary>
    Private Sub UpdateInputGridView()
        If InputGridView Is Nothing Then Exit Sub

        ' Raised so the selection changes below are ignored by InputGridView_SelectionChanged.
        UpdatingInputs = True

        InputGridView.UnselectAll()
        ' As with the other lists, a filter created from any list can select an input row if its
        ' Filter_ID equals the row's ID.
        If CurrentReport.DeviceFilters.Count > 0 AndAlso InputGridView.Items.Count > 0 Then
            For Each inputs As DataRowView In InputGridView.Items
                Dim ID = CType(inputs.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    InputGridView.SelectedItems.Add(inputs)
                End If
            Next
        End If

        UpdatingInputs = False
    End Sub

    ''' <summary>
    ''' This reapplies saved filters to the IOCB list once its data is loaded.
    ''' </summary>
    Private Sub IOCBGridView_DataLoaded(sender As Object, e As EventArgs) Handles IOCBGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdateIOCBGridView()
    End Sub

    ''' <summary>
    ''' Same remove-then-add steps as the other lists, with new filters tagged IOCB.
    ''' </summary>
    Private Sub IOCBGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles IOCBGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        If UpdatingIOCBs Then Exit Sub

        For Each IOCB As DataRowView In e.RemovedItems
            Dim id = CType(IOCB.Item("ID"), Guid)
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each IOCB As DataRowView In e.AddedItems
            Dim id = CType(IOCB.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' Skipped when any filter already holds this ID, so a row never gains a second
                ' filter.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.IOCB)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the IOCB selection under UpdatingIOCBs; a row is selected when any filter matches
    ''' its ID.
    ''' </summary>
    Private Sub UpdateIOCBGridView()
        If IOCBGridView Is Nothing Then Exit Sub

        UpdatingIOCBs = True

        IOCBGridView.UnselectAll()
        If CurrentReport.DeviceFilters.Count > 0 AndAlso IOCBGridView.Items.Count > 0 Then
            For Each IOCB As DataRowView In IOCBGridView.Items
                Dim ID = CType(IOCB.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    IOCBGridView.SelectedItems.Add(IOCB)
                End If
            Next
        End If

        UpdatingIOCBs = False
    End Sub


    ''' <summary>
    ''' This reapplies saved filters to the floor list after loading.
    ''' </summary>
    Private Sub FloorGridView_DataLoaded(sender As Object, e As EventArgs) Handles FloorGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdateFloorGridView()
    End Sub

    ''' <summary>
    ''' Turns floor selection changes into filter edits; new filters are tagged Floor.
    ''' </summary>
    Private Sub FloorGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles FloorGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        If UpdatingFloors Then Exit Sub

        For Each Floor As DataRowView In e.RemovedItems
            Dim id = CType(Floor.Item("ID"), Guid)
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each Floor As DataRowView In e.AddedItems
            Dim id = CType(Floor.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' A Floor filter is only created when no filter of any type has this ID.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Floor)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the floor selection under UpdatingFloors, using the same matching on ID only.
    ''' </summary>
    Private Sub UpdateFloorGridView()
        If FloorGridView Is Nothing Then Exit Sub

        UpdatingFloors = True

        FloorGridView.UnselectAll()
        If CurrentReport.DeviceFilters.Count > 0 AndAlso FloorGridView.Items.Count > 0 Then
            For Each Floor As DataRowView In FloorGridView.Items
                Dim ID = CType(Floor.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    FloorGridView.SelectedItems.Add(Floor)
                End If
            Next
        End If

        UpdatingFloors = False
    End Sub

    ''' <summary>
    ''' This reapplies saved filters to the elevator cab list after loading.
    ''' </summary>
    Private Sub ElevatorCabsGridView_DataLoaded(sender As Object, e As EventArgs) Handles ElevatorCabsGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdateElevatorCabsGridView()
    End Sub

    ''' <summary>
    ''' Handles the cab list like the others, except that new filters are tagged Panel.
    ''' </summary>
    Private Sub ElevatorCabsGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles ElevatorCabsGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        If UpdatingElevatorCabs Then Exit Sub

        For Each ElevatorCabs As DataRowView In e.RemovedItems
            Dim id = CType(ElevatorCabs.Item("ID"), Guid)
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each ElevatorCabs As DataRowView In e.AddedItems
            Dim id = CType(ElevatorCabs.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' Cab rows are stored with ReportFilterType.Panel.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Panel)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the cab selection under UpdatingElevatorCabs; a Panel filter, or any other filter
    ''' with the same ID, selects the row.
    ''' </summary>
    Private Sub UpdateElevatorCabsGridView()
        If ElevatorCabsGridView Is Nothing Then Exit Sub

        UpdatingElevatorCabs = True

        ElevatorCabsGridView.UnselectAll()
        If CurrentReport.DeviceFilters.Count > 0 AndAlso ElevatorCabsGridView.Items.Count > 0 Then
            For Each ElevatorCabs As DataRowView In ElevatorCabsGridView.Items
                Dim ID = CType(ElevatorCabs.Item("ID"), Guid)

                Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = ID)
                If index >= 0 Then             'If filter exists
                    ElevatorCabsGridView.SelectedItems.Add(ElevatorCabs)
                End If
            Next
        End If

        UpdatingElevatorCabs = False
    End Sub


    ''' <summary>
    ''' Hands off to UpdatePartitionGridView once the partition list has loaded and a report is
    ''' open.
    ''' </summary>
    Private Sub PartitionGridView_DataLoaded(sender As Object, e As EventArgs) Handles PartitionGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        UpdatePartitionGridView()
    End Sub

    ''' <summary>
    ''' Turns partition selection changes into filter edits; new filters are tagged Partition.
    ''' </summary>
    Private Sub PartitionGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles PartitionGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        ' While UpdatingPartitions is set, selection changes are treated as code-driven and do not
        ' touch the filters.
        If UpdatingPartitions Then Exit Sub

        ' Each deselected partition removes the first filter with its ID, if one exists.
        For Each Partition As DataRowView In e.RemovedItems
            Dim id = CType(Partition.Item("ID"), Guid)
            Dim filter = CurrentReport.DeviceFilters.ToList.Find(Function(x) x.Filter_ID = id)

            If filter IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(filter)
            End If
        Next

        For Each Partition As DataRowView In e.AddedItems
            Dim id = CType(Partition.Item("ID"), Guid)
            Dim index = CurrentReport.DeviceFilters.ToList.FindIndex(Function(x) x.Filter_ID = id)

            If index = -1 Then
                ' A Partition filter is added only when no filter of any type already has this ID.
                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Partition)
            End If
        Next
    End Sub
End Class
