' Lets the user assign time zones to a site's doors, readers, auxiliary outputs, inputs, IOCB
' inputs and outputs, and elevator floors, and then save those assignments. Initialize sets a
' SiteViewModel as the DataContext. DataContextChanged then passes the site into the shared
' "CurrentTimeZoneAssignmentVM" resource and subscribes to the site's panel and bank collections.
' Each tab's grid gets its ItemsSource only when that tab is selected. The Assign buttons write
' the chosen values onto the selected grid rows. Save validates every ACU before it saves any ACU
' or bank, and ConfirmExit together with the Navigating handler stops the user from leaving with
' unsaved changes unless they choose to.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports Valvivio.DAL
Imports Valvivio.HelperClasses
Imports Valvivio.Enums
Imports Valvivio.DragAndDropMode
Imports Valvivio.HardwareStateMode
Imports Valvivio.NetworkMessage
Imports Valvivio.ResourceTools
Imports System.Windows.Threading
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports System.Collections.Specialized
Imports Telerik.Windows.Controls.Data.PropertyGrid

''' <summary>
''' Implements IAuroraSetupControl so that the setup host can call Initialize, Save, Refresh and
''' ConfirmExit on this page and read its PageManager.
''' </summary>
Public Class AssignTimeZones

    Implements IAuroraSetupControl

    ''' <summary>
    ''' Created together with the page, with its Owner set to this page, so that
    ''' SitesListing_SelectionChanged can pass site-list selections on to it.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

#Region "Events"

    ''' <summary>
    ''' The permission bindings are refreshed before the user can act, so enabled states match the
    ''' current rights. The Navigating subscription makes any navigation away from the page go
    ''' through ConfirmExit first.
    ''' </summary>
    Private Sub AssignTimeZones_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        'give the doors tab focus so we don't have to see the default focus
        DoorsTab.Focus()
    End Sub

    ''' <summary>
    ''' Makes each IsEnabled binding on the tab panels, and on every grid row that has already been
    ''' created, read its source again. Rows whose container has not been generated return Nothing
    ''' from ContainerFromItem and are skipped. They get their binding evaluated when they are
    ''' created.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'update the bindings for the ability to assign time zone (canWriteProperty)
        DoorsStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ' ItemsSource stays Nothing until this grid's tab has been selected once, because the
        ' grids are bound lazily, so the loop below is skipped in that case.
        Dim innerItemsEnumerable = TryCast(DoorTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerable IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerable
                Dim innerRow = TryCast(DoorTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ReadersStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Dim innerItemsEnumerableReader = TryCast(ReaderTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableReader IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableReader
                Dim innerRow = TryCast(ReaderTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If


        AuxiliaryOutputsStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Dim innerItemsEnumerableAuxOutput = TryCast(AuxOutputTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableAuxOutput IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableAuxOutput
                Dim innerRow = TryCast(AuxOutputTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If


        InputsStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Dim innerItemsEnumerableInput = TryCast(InputsTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableInput IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableInput
                Dim innerRow = TryCast(InputsTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        ' The IOCBs tab has one panel holding two grids, inputs and outputs. The rows of both
        ' grids are refreshed under this one panel binding.
        IOCBsStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Dim innerItemsEnumerableInputInput = TryCast(IOCBInputsTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableInputInput IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableInputInput
                Dim innerRow = TryCast(IOCBInputsTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        ' This is the second IOCB grid. It shares the panel binding above and has no panel binding
        ' of its own.
        Dim innerItemsEnumerableOutputInput = TryCast(IOCBOutputsTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableOutputInput IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableOutputInput
                Dim innerRow = TryCast(IOCBOutputsTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If


        ' The floors grid is usually already bound at this point, because RefreshBankFloors sets
        ' its ItemsSource no matter which tab is selected.
        ElevatorsStackPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        Dim innerItemsEnumerableFloorTimeZone = TryCast(FloorTimeZoneAssignmentGrid.ItemsSource, IEnumerable)
        If innerItemsEnumerableFloorTimeZone IsNot Nothing Then
            For Each innerItemsRecord In innerItemsEnumerableFloorTimeZone
                Dim innerRow = TryCast(FloorTimeZoneAssignmentGrid.ItemContainerGenerator.ContainerFromItem(innerItemsRecord), GridViewRow)
                If innerRow IsNot Nothing Then
                    innerRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        'update the amag Reader column permissions

        FrontOnModeCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        ' The reader mode columns are controlled through the grid column IsVisible property, not
        ' IsEnabled, so these columns are hidden rather than greyed out when permission is
        ' missing.
        RearOnModeCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        FrontOffModeCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        RearOffModeCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Unsubscribes from the old site's collections and then rebuilds state for the new site. The
    ''' grid of the tab that is already selected is bound again here, because SelectionChanged does
    ''' not fire for a tab that stays selected.
    ''' </summary>
    Private Sub AssignTimeZones_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' The previous site's collections stop notifying this page before the new site is hooked.
        Dim oldSiteVM = TryCast(e.OldValue, SiteViewModel)
        If oldSiteVM IsNot Nothing Then
            If oldSiteVM.Site.Panels IsNot Nothing Then
                RemoveHandler oldSiteVM.Site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
            End If
            If oldSiteVM.Site.Banks IsNot Nothing Then
                RemoveHandler oldSiteVM.Site.Banks.CollectionChanged, AddressOf BanksCollectionChanged
            End If
        End If

        ' These calls set assignmentVM.Site to the new site before the Select Case below runs, so
        ' the rebound grids read the new site's collections and not the old ones.
        RefreshSitePanels()
        RefreshBankFloors()

        Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)

        ' If no tab is selected yet, nothing is bound here. UntilDetailsContent_SelectionChanged
        ' binds the grid once a tab is chosen.
        If assignmentVM IsNot Nothing AndAlso UntilDetailsContent.SelectedItem IsNot Nothing Then
            Select Case UntilDetailsContent.SelectedItem.Name
                Case "DoorsTab"
                    DoorTimeZoneAssignmentGrid.ItemsSource = assignmentVM.DoorTZAssignments
                Case "ReadersTab"
                    ReaderTimeZoneAssignmentGrid.ItemsSource = assignmentVM.ReaderTZAssignments
                Case "AuxiliaryOutputsTab"
                    AuxOutputTimeZoneAssignmentGrid.ItemsSource = assignmentVM.AuxOutputTZAssignments
                Case "InputsTab"
                    InputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.InputTZAssignments
                Case "IOCBsTab"
                    IOCBInputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.IOCBInputTZAssignments
                    IOCBOutputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.IOCBOutputTZAssignments
                Case "ElevatorsTab"
                    FloorTimeZoneAssignmentGrid.ItemsSource = assignmentVM.Floors
            End Select
        End If

    End Sub

    ''' <summary>
    ''' Runs on any change to the site's Panels collection, such as an add or a remove, and pushes
    ''' the site into the shared view model again.
    ''' </summary>
    Private Sub PanelsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RefreshSitePanels()
    End Sub

    ''' <summary>
    ''' The RemoveHandler before AddHandler keeps exactly one subscription, even though this method
    ''' runs again on every panel collection change and on every DataContext change. Removing a
    ''' handler that is not attached does nothing.
    ''' </summary>
    Private Sub RefreshSitePanels()

        Dim siteVM = TryCast(DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then
            Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)
            ' Sets the Site of the view model resource that is shared by every handler on this
            ' page, so the assignment collections read from the site now in the DataContext.
            assignmentVM.Site = siteVM.Site
            If siteVM.Site.Panels IsNot Nothing Then
                RemoveHandler siteVM.Site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
                AddHandler siteVM.Site.Panels.CollectionChanged, AddressOf PanelsCollectionChanged
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like RefreshSitePanels for the Banks collection. It also rebinds the floor grid every
    ''' time, whichever tab is active, so the floor list follows bank changes at once.
    ''' </summary>
    Private Sub RefreshBankFloors()

        Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)

        Dim siteVM = TryCast(DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then
            assignmentVM.Site = siteVM.Site
            If siteVM.Site.Banks IsNot Nothing Then
                RemoveHandler siteVM.Site.Banks.CollectionChanged, AddressOf BanksCollectionChanged
                AddHandler siteVM.Site.Banks.CollectionChanged, AddressOf BanksCollectionChanged
            End If
            FloorTimeZoneAssignmentGrid.ItemsSource = assignmentVM.Floors
        End If

    End Sub

    ''' <summary>
    ''' Runs on any change to the site's Banks collection, such as an add or a remove, and rebuilds
    ''' the floor binding through RefreshBankFloors.
    ''' </summary>
    Private Sub BanksCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RefreshBankFloors()
    End Sub

    ''' <summary>
    ''' Does nothing unless a time zone is chosen in the combo. Otherwise every selected door row
    ''' gets that zone, and the selection is then cleared so the next assignment starts from no
    ''' rows.
    ''' </summary>
    Private Sub AssignTZToDoors_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToDoors.Click

        If TimeZoneToDoorOptions.SelectedValue IsNot Nothing Then
            For Each tDevice As TogglableDevice In DoorTimeZoneAssignmentGrid.SelectedItems
                tDevice.AssignedTimeZone = CType(TimeZoneToDoorOptions.SelectedValue, TimeZone)
            Next
            DoorTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Replaces the grid's built-in sorting for the reader On and Off mode columns only. Each click
    ''' moves the column through the cycle none, ascending, descending, none. All other columns fall
    ''' through and keep the grid's own sorting.
    ''' </summary>
    Private Sub ReaderTimeZoneAssignmentGrid_Sorting(sender As Object, e As GridViewSortingEventArgs) Handles ReaderTimeZoneAssignmentGrid.Sorting

        Dim sortingGrid = TryCast(sender, RadGridView)
        If sortingGrid Is Nothing Then
            Exit Sub
        End If

        If e.Column.UniqueName = "TimeZoneOnMode" Then
            'Set Cancel to True to prevent automatic sorting.
            e.Cancel = True

            ' Finds this column's existing descriptor by searching for the property name in the
            ' text of the sorting expression body. The descriptor that the branch below creates
            ' for this column contains "TimeZoneOnMode" in that text.
            Dim sort = sortingGrid.SortDescriptors.OfType(Of SortDescriptor(Of TogglableDevice, System.String)).Where(Function(d) d.SortingExpression.Body.ToString().Contains("TimeZoneOnMode")).Select(Function(d) d).FirstOrDefault()
            If sort Is Nothing Then
                'If a sort derscriptor for this column does not currently exist then this sort must be the primary sort.

                'Clear all SortDescritors if multiple columns sorting is not enabled.
                If Not e.IsMultipleColumnSorting Then
                    sortingGrid.SortDescriptors.Clear()
                End If

                'Create new SortDescriptor.
                Dim descriptor As SortDescriptor(Of TogglableDevice, System.String) = New SortDescriptor(Of TogglableDevice, System.String)() With {
                    .SortingExpression = Function(t As TogglableDevice) CType(CType(t, Reader).TimeZoneOnMode, Integer?).ToString(),
                    .SortDirection = System.ComponentModel.ListSortDirection.Ascending
                }

                'Add new SortDescriptor to the CompositeSortDescriptors.
                sortingGrid.SortDescriptors.Add(descriptor)
                ' e.Cancel stops the grid from updating the column's sort indicator itself, so the
                ' header arrow is set here by hand to match the descriptor.
                e.Column.SortingState = SortingState.Ascending
            Else
                If sort.SortDirection = ListSortDirection.Ascending Then
                    'Change the SortDirection if a sort descriptor for the column currently exists.
                    sort.SortDirection = ListSortDirection.Descending
                    e.Column.SortingState = SortingState.Descending
                Else
                    'Remove the sort descriptor from the CompositeSortDescriptors to disable sorting.
                    sortingGrid.SortDescriptors.Remove(sort)
                    e.Column.SortingState = SortingState.None
                End If
            End If
        End If

        ' This is a separate If and not an ElseIf, but a column has only one UniqueName, so at
        ' most one of these two blocks runs on each click.
        If e.Column.UniqueName = "TimeZoneOffMode" Then
            'Set Cancel to True to prevent automatic sorting.
            e.Cancel = True

            Dim sort = sortingGrid.SortDescriptors.OfType(Of SortDescriptor(Of TogglableDevice, System.String)).Where(Function(d) d.SortingExpression.Body.ToString().Contains("TimeZoneOffMode")).Select(Function(d) d).FirstOrDefault()
            If sort Is Nothing Then
                'If a sort derscriptor for this column does not currently exist then this sort must be the primary sort.

                'Clear all SortDescritors if multiple columns sorting is not enabled.
                If Not e.IsMultipleColumnSorting Then
                    sortingGrid.SortDescriptors.Clear()
                End If

                'Create new SortDescriptor.
                Dim descriptor As SortDescriptor(Of TogglableDevice, System.String) = New SortDescriptor(Of TogglableDevice, System.String)() With {
                    .SortingExpression = Function(t As TogglableDevice) CType(CType(t, Reader).TimeZoneOffMode, Integer?).ToString(),
                    .SortDirection = System.ComponentModel.ListSortDirection.Ascending
                }

                'Add new SortDescriptor to the CompositeSortDescriptors.
                sortingGrid.SortDescriptors.Add(descriptor)
                e.Column.SortingState = SortingState.Ascending
            Else
                If sort.SortDirection = ListSortDirection.Ascending Then
                    'Change the SortDirection if a sort descriptor for the column currently exists.
                    sort.SortDirection = ListSortDirection.Descending
                    e.Column.SortingState = SortingState.Descending
                Else
                    'Remove the sort descriptor from the CompositeSortDescriptors to disable sorting.
                    sortingGrid.SortDescriptors.Remove(sort)
                    e.Column.SortingState = SortingState.None
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Each of the three combos is applied on its own, and a combo left empty leaves that property
    ''' as it was. The time zone is written first, so the mode checks below see the newly assigned
    ''' zone. For example, choosing NotApplicable together with any On mode stores mode 0, not the
    ''' chosen mode.
    ''' </summary>
    Private Sub AssignTZToReaders_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToReaders.Click

        Dim anythingChanged As Boolean = False

        ' anythingChanged stays False when no rows are selected or when all three combos are
        ' empty, and in that case the current row selection is kept.
        For Each tDevice As TogglableDevice In ReaderTimeZoneAssignmentGrid.SelectedItems

            If TimeZoneToReaderOptions.SelectedValue IsNot Nothing Then
                tDevice.AssignedTimeZone = CType(TimeZoneToReaderOptions.SelectedValue, TimeZone)
                anythingChanged = True
            End If

            If OnModeOptions.SelectedValue IsNot Nothing Then
                ' A reader whose zone is NotApplicable always has its modes reset to 0, even when
                ' the user picked a specific mode.
                If Not Equals(CType(tDevice, Reader).AssignedTimeZone, TimeZone.NotApplicable) Then
                    CType(tDevice, Reader).TimeZoneOnMode = CType(OnModeOptions.SelectedValue, Enums.TimeZoneMode)
                    anythingChanged = True
                Else
                    CType(tDevice, Reader).TimeZoneOnMode = CType(0, Enums.TimeZoneMode)
                    anythingChanged = True
                End If

            End If

            If OffModeOptions.SelectedValue IsNot Nothing Then
                If Not Equals(CType(tDevice, Reader).AssignedTimeZone, TimeZone.NotApplicable) Then
                    CType(tDevice, Reader).TimeZoneOffMode = CType(OffModeOptions.SelectedValue, Enums.TimeZoneMode)
                    anythingChanged = True
                Else
                    CType(tDevice, Reader).TimeZoneOffMode = CType(0, Enums.TimeZoneMode)
                    anythingChanged = True
                End If
            End If

        Next

        ' The selection is cleared only after at least one value was written, so a click with
        ' every combo empty keeps the user's rows selected.
        If anythingChanged Then
            ReaderTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Follows the same rule as the doors: nothing happens without a chosen zone, and otherwise the
    ''' zone is written to each selected row and the selection is cleared.
    ''' </summary>
    Private Sub AssignTZToAuxOutputs_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToAuxOutputs.Click

        If TimeZoneToAuxOutputOptions.SelectedValue IsNot Nothing Then
            For Each tDevice As TogglableDevice In AuxOutputTimeZoneAssignmentGrid.SelectedItems
                tDevice.AssignedTimeZone = CType(TimeZoneToAuxOutputOptions.SelectedValue, TimeZone)
            Next
            AuxOutputTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

    ''' <summary>
    ''' The time zone and the input mode are applied separately, so a user can change only the mode
    ''' and keep each row's current zone. Every row in this grid must be an Input for the cast to
    ''' work.
    ''' </summary>
    Private Sub AssignTZToInputs_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToInputs.Click

        Dim anythingChanged As Boolean = False

        For Each tDevice As TogglableDevice In InputsTimeZoneAssignmentGrid.SelectedItems

            If TimeZoneToInputOptions.SelectedValue IsNot Nothing Then
                tDevice.AssignedTimeZone = CType(TimeZoneToInputOptions.SelectedValue, TimeZone)
                anythingChanged = True
            End If

            If InputTimeZoneModeOptions.SelectedValue IsNot Nothing Then
                CType(tDevice, Input).Mode = CType(InputTimeZoneModeOptions.SelectedValue, Enums.InputTimeZoneMode)
                anythingChanged = True
            End If

        Next

        ' As with the readers, the selection is kept when both combos are empty and nothing was
        ' written.
        If anythingChanged Then
            InputsTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Gives the input Mode column the same none, ascending, descending, none cycle as the reader
    ''' mode columns, with the mode's integer value as a string for the sort key.
    ''' </summary>
    Private Sub InputsTimeZoneAssignmentGrid_Sorting(sender As Object, e As GridViewSortingEventArgs) Handles InputsTimeZoneAssignmentGrid.Sorting

        Dim sortingGrid = TryCast(sender, RadGridView)
        If sortingGrid Is Nothing Then
            Exit Sub
        End If

        If e.Column.UniqueName = "Mode" Then
            'Set Cancel to True to prevent automatic sorting.
            e.Cancel = True

            ' Unlike the reader handler, this lookup takes the first descriptor of this generic
            ' type without checking its expression text.
            Dim sort = sortingGrid.SortDescriptors.OfType(Of SortDescriptor(Of TogglableDevice, System.String)).Select(Function(d) d).FirstOrDefault()
            If sort Is Nothing Then
                'If a sort derscriptor for this column does not currently exist then this sort must be the primary sort.

                'Clear all SortDescritors if multiple columns sorting is not enabled.
                If Not e.IsMultipleColumnSorting Then
                    sortingGrid.SortDescriptors.Clear()
                End If

                'Create new SortDescriptor.
                Dim descriptor As SortDescriptor(Of TogglableDevice, System.String) = New SortDescriptor(Of TogglableDevice, System.String)() With {
                    .SortingExpression = Function(t As TogglableDevice) CType(CType(t, Input).Mode, Integer?).ToString(),
                    .SortDirection = System.ComponentModel.ListSortDirection.Ascending
                }

                'Add new SortDescriptor to the CompositeSortDescriptors.
                sortingGrid.SortDescriptors.Add(descriptor)
                e.Column.SortingState = SortingState.Ascending
            Else
                If sort.SortDirection = ListSortDirection.Ascending Then
                    'Change the SortDirection if a sort descriptor for the column currently exists.
                    sort.SortDirection = ListSortDirection.Descending
                    e.Column.SortingState = SortingState.Descending
                Else
                    'Remove the sort descriptor from the CompositeSortDescriptors to disable sorting.
                    sortingGrid.SortDescriptors.Remove(sort)
                    e.Column.SortingState = SortingState.None
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' A single combo supplies the zone for both IOCB grids, so selected inputs and selected
    ''' outputs get the same zone in one click. Both selections are cleared only when a zone was
    ''' chosen.
    ''' </summary>
    Private Sub AssignTZToIOCBDevices_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToIOCBDevices.Click

        If TimeZoneToIOCBInputOptions.SelectedValue IsNot Nothing Then
            For Each tDevice As TogglableDevice In IOCBInputsTimeZoneAssignmentGrid.SelectedItems
                tDevice.AssignedTimeZone = CType(TimeZoneToIOCBInputOptions.SelectedValue, TimeZone)
            Next

            For Each tDevice As TogglableDevice In IOCBOutputsTimeZoneAssignmentGrid.SelectedItems
                tDevice.AssignedTimeZone = CType(TimeZoneToIOCBInputOptions.SelectedValue, TimeZone)
            Next

            IOCBInputsTimeZoneAssignmentGrid.SelectedItems.Clear()
            IOCBOutputsTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

    ''' <summary>
    ''' anyItemsSelected tells whether a time zone is chosen, not whether any rows are selected. It
    ''' decides whether the selection is cleared after the loop.
    ''' </summary>
    Private Sub AssignTZToFloors_Click(sender As Object, e As RoutedEventArgs) Handles AssignTZToFloors.Click

        Dim anyItemsSelected = TimeZoneToFloorOptions.SelectedValue IsNot Nothing

        For Each tDevice As TogglableDevice In FloorTimeZoneAssignmentGrid.SelectedItems
            If TimeZoneToFloorOptions.SelectedValue IsNot Nothing Then
                tDevice.AssignedTimeZone = CType(TimeZoneToFloorOptions.SelectedValue, TimeZone)
            End If
        Next

        If anyItemsSelected Then
            FloorTimeZoneAssignmentGrid.SelectedItems.Clear()
        End If

    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Late bound: the For Each and the Save call are resolved at run time on whatever collection
    ''' is passed in. Only items whose exact type is ACU are saved, so other panel types, and types
    ''' derived from ACU, are skipped. The collection is locked while the loop runs.
    ''' </summary>
    Public Sub AcuWorkerSave(objectToSave As Object)

        SyncLock objectToSave

            For Each innerObject In objectToSave
                If innerObject.GetType() Is GetType(ACU) Then
                    innerObject.Save()
                End If
            Next

        End SyncLock

    End Sub

    ''' <summary>
    ''' Saves each bank in turn, passing Nothing as Save's argument. An exception from any bank
    ''' stops the loop and reaches the caller's Catch blocks.
    ''' </summary>
    Public Sub BankWorkerSave(objectToSave As List(Of Bank))

        For Each currentBank As Bank In objectToSave
            currentBank.Save(Nothing)
        Next

    End Sub

    ''' <summary>
    ''' Returns False without validating or saving when the database cannot be reached. Every ACU is
    ''' validated before anything is written, so one failure blocks the whole save. After
    ''' validation, ACUs are saved before banks. The result is True only when both groups finish
    ''' without an exception.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save

        Dim successful = False

        'If no save is necessary then success is true
        Dim validationSuccess As Boolean = True

        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return successful
        End If

        Dim siteVM = TryCast(DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then

            Dim panelList = siteVM.Site.Panels
            If panelList IsNot Nothing Then

                Try

                    Dim errorMessageList As List(Of String) = New List(Of String)
                    Dim detailedErrorList As List(Of ValvivioValidationError) = New List(Of ValvivioValidationError)

                    For Each currentPanel In panelList
                        If currentPanel.GetType Is GetType(ACU) Then
                            ' detailedErrorList is shared by all panels and never cleared, so each
                            ' failing panel's loop reads earlier panels' errors again. The
                            ' Contains check below keeps each "instance: message" line only once.
                            If Not currentPanel.Validate(detailedErrorList) Then
                                validationSuccess = False
                                For Each valError In detailedErrorList
                                    Dim errorMessage As String = String.Format("{0}: {1}", valError.InstanceName, valError.ErrorMessage)
                                    If Not errorMessageList.Contains(errorMessage) Then
                                        errorMessageList.Add(errorMessage)
                                    End If
                                Next
                            End If
                        End If
                    Next

                    If validationSuccess Then

                        AcuWorkerSave(panelList)

                        If siteVM.Site.Banks IsNot Nothing Then
                            ' ToList takes a snapshot of the banks, so the save loop does not
                            ' iterate the live collection that BanksCollectionChanged watches.
                            Dim bankList As List(Of Bank) = siteVM.Site.Banks.ToList
                            If bankList IsNot Nothing Then
                                BankWorkerSave(bankList)
                            End If
                        End If

                        successful = True

                    Else
                        Dim errorMessageString As New StringBuilder
                        'combine all the error strings into a single error message
                        For Each errorString In errorMessageList
                            errorMessageString.AppendLine(errorString)
                        Next
                        ' Marks the validation errors on the inputs grid before the combined
                        ' message box is shown.
                        HelperFunctions.DisplayValidationErrors(InputsTimeZoneAssignmentGrid)

                        MessageBox.Show(errorMessageString.ToString, GetResource("Hardware", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                    End If

                Catch kce As ValvivioConcurrencyException

                    ' On a concurrency conflict, No calls Refresh(False) and the result stays
                    ' False. Yes calls Refresh(True) and then calls Save again, returning the
                    ' retry's result. Each further conflict in a retry asks the user again, so
                    ' retries go on only while the user keeps answering Yes.
                    Dim title = GetResource("ConcurrencyExceptionTitle", Nothing)
                    Dim message = GetResource("ConcurrencyExceptionMessage", Nothing)

                    Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)

                    If MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        If assignmentVM IsNot Nothing Then
                            assignmentVM.Refresh(False)
                        Else
                            title = GetResource("AssignTimeZones", Nothing)
                            message = GetResource("UnableToRefresh", Nothing)
                            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    Else
                        If assignmentVM IsNot Nothing Then
                            assignmentVM.Refresh(True)
                            successful = Save()
                        Else
                            title = GetResource("AssignTimeZones", Nothing)
                            message = GetResource("UnableToRefresh", Nothing)
                            MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
                        End If
                    End If

                    ' Returns here so the outcome of the concurrency prompt, including any retry
                    ' result, is what the caller receives.
                    Return successful

                Catch dae As ItemAlreadyDeleted
                    ' When a device has already been deleted, the panels and the view model are
                    ' reloaded so the grids stop showing it. Save then returns False.
                    Dim title = GetResource("ItemDeleted", Nothing)
                    Dim message = GetResource("DevicesDeleted", Nothing)
                    MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Information)

                    Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)
                    If assignmentVM IsNot Nothing Then
                        assignmentVM.Site.Panels.Refresh(False, True)
                        assignmentVM.Refresh(False)
                    End If

                Catch dbclex As ValvivioDatabaseConnectionLostException
                    ' Handles a connection lost during the save itself, as opposed to the
                    ' CanConnect check made before it, and returns False.
                    MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As Exception
                    ' Any other failure is logged with the exception text and its stack trace. The
                    ' user sees a general message, and Save returns False.
                    Dim saveError = GetResource("SaveError", Nothing)
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(saveError, GetResource("AssignTimeZones", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If

        Return successful

    End Function

    ''' <summary>
    ''' The host calls this to reload the page. It always passes True to the view model's Refresh,
    ''' and does nothing when the resource is Nothing.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)

        If assignmentVM IsNot Nothing Then
            assignmentVM.Refresh(True)
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged also bubbles up from the combos and grids inside the tabs, so the
    ''' TabControl check limits this handler to real tab switches. Only the grids of newly selected
    ''' tabs are bound here, which delays loading each device list until its tab is opened.
    ''' </summary>
    Private Sub UntilDetailsContent_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles UntilDetailsContent.SelectionChanged

        If TypeOf e.Source Is TabControl Then
            Dim assignmentVM = CType(FindResource("CurrentTimeZoneAssignmentVM"), TimeZoneAssignmentVM)
            For Each item As TabItem In e.AddedItems
                Select Case item.Name
                    Case "DoorsTab"
                        DoorTimeZoneAssignmentGrid.ItemsSource = assignmentVM.DoorTZAssignments
                    Case "ReadersTab"
                        ReaderTimeZoneAssignmentGrid.ItemsSource = assignmentVM.ReaderTZAssignments
                    Case "AuxiliaryOutputsTab"
                        AuxOutputTimeZoneAssignmentGrid.ItemsSource = assignmentVM.AuxOutputTZAssignments
                    Case "InputsTab"
                        InputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.InputTZAssignments
                    Case "IOCBsTab"
                        IOCBInputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.IOCBInputTZAssignments
                        IOCBOutputsTimeZoneAssignmentGrid.ItemsSource = assignmentVM.IOCBOutputTZAssignments
                    Case "ElevatorsTab"
                        FloorTimeZoneAssignmentGrid.ItemsSource = assignmentVM.Floors
                End Select
            Next
        End If

    End Sub

    ''' <summary>
    ''' Returns True when there is no site or when no ACU or bank has been modified. Otherwise the
    ''' user chooses between Yes, which returns Save's result, No, which rejects every change and
    ''' returns True, and Cancel, which returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit

        Dim successful As Boolean = True

        Dim acusModified As IEnumerable(Of ACU) = Nothing
        Dim banksModified As IEnumerable(Of Bank) = Nothing

        Dim siteVM = TryCast(Me.DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then

            If siteVM.Site.Panels IsNot Nothing Then
                ' Both queries are deferred, so WasModified is checked each time they are
                ' enumerated: once by Count below, and again by the RejectChanges loops.
                acusModified = siteVM.Site.Panels.Where(Function(pnl As Panel) TypeOf pnl Is ACU AndAlso CType(pnl, ACU).WasModified).Select(Function(pnl) CType(pnl, ACU))
            End If

            If siteVM.Site.Banks IsNot Nothing Then
                banksModified = siteVM.Site.Banks.Where(Function(b As Bank) b.WasModified)
            End If

            ' Count >= 1 on either query is enough to ask the user. Unmodified sites skip the
            ' dialog and return True.
            If (acusModified IsNot Nothing AndAlso acusModified.Count >= 1) OrElse (banksModified IsNot Nothing AndAlso banksModified.Count >= 1) Then
                Select Case MessageBox.Show(GetResource("SaveChangesQuestion", Nothing), GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            successful = Me.Save()
                        End Using
                        Return successful
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            If acusModified IsNot Nothing Then
                                For Each modifiedAcu As ACU In acusModified
                                    modifiedAcu.RejectChanges()
                                Next
                            End If

                            If banksModified IsNot Nothing Then
                                For Each modifiedBank As Bank In banksModified
                                    modifiedBank.RejectChanges()
                                Next
                            End If
                        End Using
                        Return successful
                End Select
                ' Reached for Cancel, or when the dialog is closed without an answer, so the
                ' caller stays on the page.
                Return False
            End If
        End If

        Return True

    End Function

#End Region

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Setting DataContext raises DataContextChanged, which binds the shared view model and
    ''' subscribes to the collections before the site list selection is synced.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
    End Sub

    ''' <summary>
    ''' Passes the site list selection on to the page manager, which handles switching between
    ''' sites.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

    ''' <summary>
    ''' Navigation goes ahead only when the database is reachable and ConfirmExit returns True. With
    ''' no connection, navigation is always cancelled. After navigation is allowed, the handler
    ''' unsubscribes so it does not prompt again.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Accepts a time zone setting only when its zone is not AllDay and its Type is neither
    ''' timeZone nor holidays. Every other entry is hidden from the view.
    ''' </summary>
    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        If (Not (CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.AllDay) AndAlso (CType(e.Item, TimeZoneSettingsBySite).TimeZone.Type <> ScheduleTypes.timeZone)) AndAlso (CType(e.Item, TimeZoneSettingsBySite).TimeZone.Type <> ScheduleTypes.holidays) Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

End Class
