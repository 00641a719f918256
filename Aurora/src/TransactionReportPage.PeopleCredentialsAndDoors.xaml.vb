' Drives the people, credential, panel, door and EPlex door pickers of the transaction report
' page, turning grid selections into filter entries on CurrentReport. People are found through the
' "SearchCriteria" resource. In automatic mode each criteria change restarts a 400 ms one-shot
' timer, and its elapsed handler runs SearchPeople back on the UI thread; manual mode waits for
' the search button instead. The credential and device grids turn SelectionChanged removals and
' additions into CredentialFilters or DeviceFilters edits. Their Update methods reselect rows from
' the saved filters under an Updating flag, so the resync doesn't feed back into filter edits.
Imports System.ComponentModel
Imports System.Data
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Input.StylusPlugIns
Imports Valvivio.Enums
Imports System.DirectoryServices
Imports System.DirectoryServices.AccountManagement
Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Member Variables"
    ''' <summary>
    ''' Guards creation, restart and disposal of WaitTimer. FilterPropertyChanged runs on the UI
    ''' thread, while the timer's Elapsed handler runs on a thread-pool thread, and both touch the
    ''' same field.
    ''' </summary>
    Private ReadOnly WaitTimerLock As New Object
#End Region


#Region "Controls"
#End Region

#Region "Private Sub Procedures"
#Region "Search Methods"
    ''' <summary>
    ''' Sets ManualSearch from the current principal's preferences; the flag stays False when there
    ''' is no principal. ManualSearch is later read by WaitTimerElapsed and PeopleGrid_Loaded.
    ''' </summary>
    Private Sub CheckSearchType()
        ManualSearch = False
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal) IsNot Nothing Then
            If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
                ManualSearch = True
            End If
        End If

        Dim Searching = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If ManualSearch Then
            RemoveHandler Searching.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Visible
        Else
            ' Removing before adding keeps exactly one subscription if this method runs more than
            ' once. Without it, each criteria change would fire FilterPropertyChanged twice or
            ' more.
            RemoveHandler Searching.PropertyChanged, AddressOf FilterPropertyChanged
            AddHandler Searching.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Collapsed
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds FoundPeople from the criteria, then refreshes the grid's default view so
    ''' PersonFilter is re-evaluated against the new table.
    ''' </summary>
    Private Sub SearchPeople()
        If PeopleGrid Is Nothing Then Return

        Using New WaitCursor
            ' Emptying first means that, if the criteria resource is missing, FoundPeople stays
            ' empty and the refresh hides every person.
            FoundPeople.Clear()
            Dim Criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

            If Criteria IsNot Nothing Then
                FoundPeople = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People.GetFilteredPeopleTable(Criteria)
            End If

            ' Refresh makes the view rerun its filter and sort. Without it, the grid would keep
            ' showing rows chosen from the previous FoundPeople.
            If PeopleGrid.ItemsSource IsNot Nothing Then CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource).Refresh()
        End Using
    End Sub
    ''' <summary>
    ''' Debounces criteria edits. For example, keystrokes 100 ms apart keep restarting the timer, so
    ''' one search runs 400 ms after the last keystroke, not one search per keystroke.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As ComponentModel.PropertyChangedEventArgs)
        SyncLock WaitTimerLock
        If WaitTimer Is Nothing Then
            ' The timer is created only on the first change since the last elapse. AutoReset False
            ' makes it fire once; it is then torn down in WaitTimerElapsed.
            WaitTimer = New System.Timers.Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            WaitTimer.BeginInit()
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            ' Stop then Start resets the 400 ms countdown from now.
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
        End SyncLock
    End Sub
    Private Sub WaitTimerElapsed(sender As Object, e As ElapsedEventArgs)
        SyncLock WaitTimerLock
        ' A change can race with disposal, so a handler may arrive after the field is already
        ' cleared. Leaving the SyncLock through Return still releases the lock.
        If WaitTimer Is Nothing Then Return
        WaitTimer.Stop()
        ' The handler is detached and the timer disposed and set to Nothing, so the next criteria
        ' change builds a fresh timer.
        RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
        WaitTimer.Close()
        WaitTimer.Dispose()
        WaitTimer = Nothing
        End SyncLock

        If ManualSearch Then Return ' only auto search if the system is not set for manual searches. 

        ' Elapsed runs off the UI thread, and SearchPeople touches the grid and its view, so the
        ' work is queued to the page's dispatcher.
        Dispatcher.BeginInvoke(Sub()
                                   SearchPeople()
                               End Sub)
    End Sub
    Private Sub ClearPeopleSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearPeopleSearchButton.Click
        ClearPeopleFilter()
    End Sub
    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        SearchPeople()
    End Sub
    ''' <summary>
    ''' Resets the shared person criteria. In automatic mode, the resulting property changes start
    ''' the debounce timer and trigger a new search.
    ''' </summary>
    Private Sub ClearPeopleFilter()
        Dim Criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If Criteria Is Nothing Then Return

        Criteria.ClearSearchCriteria()

        Criteria.PersonType = Nothing
    End Sub
    ''' <summary>
    ''' Each item in this combo box must be a KeyValuePair(Of String, String) whose Key is a
    ''' property name of the grid's items. For example, an item with Key "LastName" replaces any
    ''' earlier sort with an ascending sort on LastName.
    ''' </summary>
    Private Sub PeopleSortComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PeopleSortComboBox.SelectionChanged
        If PeopleGrid Is Nothing Then Return
        Dim View = CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
        If View Is Nothing Then Return

        View.SortDescriptions.Clear()
        ' Only the newly added item is used. A SelectionChanged with no added item would fail at
        ' AddedItems(0).
        View.SortDescriptions.Add(New SortDescription(CType(e.AddedItems(0), KeyValuePair(Of String, String)).Key, ListSortDirection.Ascending))

        Using New WaitCursor
            View.Refresh()
        End Using
    End Sub
    ''' <summary>
    ''' Same as PeopleSortComboBox_SelectionChanged, but it sorts the grid of people already in the
    ''' report.
    ''' </summary>
    Private Sub SelectedPeopleSortComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectedPeopleSortComboBox.SelectionChanged
        If SelectedPeopleGrid Is Nothing Then Return
        Dim View = CollectionViewSource.GetDefaultView(SelectedPeopleGrid.ItemsSource)
        If View Is Nothing Then Return

        View.SortDescriptions.Clear()
        View.SortDescriptions.Add(New SortDescription(CType(e.AddedItems(0), KeyValuePair(Of String, String)).Key, ListSortDirection.Ascending))

        Using New WaitCursor
            View.Refresh()
        End Using
    End Sub
    ''' <summary>
    ''' Predicate for the people view: an item passes only if it is a Person whose ID is a key in
    ''' FoundPeople. Rows.Find requires FoundPeople to have a primary key on the person ID column.
    ''' </summary>
    Private Function PersonFilter(obj As Object) As Boolean
        Dim Grabbed = TryCast(obj, Person)
        If Grabbed Is Nothing Then Return False

        If FoundPeople.Rows.Find(Grabbed.ID) IsNot Nothing Then Return True

        Return False
    End Function
#End Region

#Region "People Selection"
    Private Sub RemovePeopleButton_Click(sender As Object, e As RoutedEventArgs) Handles RemovePeopleButton.Click
        ' The selection is copied into a list first, so the loop doesn't enumerate SelectedItems
        ' while removing filters changes the grid.
        Dim ToRemove As New List(Of Object)(SelectedPeopleGrid.SelectedItems)

        For Each Item As Object In ToRemove
            Dim Grabbed = TryCast(Item, Person)

            If Grabbed IsNot Nothing Then
                ' A person with no matching filter is skipped silently. Only the first filter with
                ' that ID is removed.
                Dim FilterCheck As TransactionReportFilter = CurrentReport.PeopleFilters.ToList.Find(Function(f) f.Filter_ID = Grabbed.ID)

                If FilterCheck IsNot Nothing Then CurrentReport.PeopleFilters.Remove(FilterCheck)
            End If
        Next

        SelectedPeopleGrid.SelectedItems.Clear()
    End Sub
    Private Sub AddPeopleButton_Click(sender As Object, e As RoutedEventArgs) Handles AddPeopleButton.Click
        ' Each selected person becomes a Person-type filter. Non-Person items are ignored, and the
        ' search grid's selection is cleared afterwards.
        For Each Item As Object In PeopleGrid.SelectedItems
            Dim Grabbed = TryCast(Item, Person)

            If Grabbed IsNot Nothing Then
                ' Filters are unique per Filter_ID. A person already in the report is skipped
                ' rather than added twice.
                Dim FilterIndex As Integer = CurrentReport.PeopleFilters.ToList.FindIndex(Function(f) f.Filter_ID = Grabbed.ID)

                If FilterIndex = -1 Then CurrentReport.PeopleFilters.Create(Grabbed.ID, ReportFilterType.Person)
            End If
        Next

        PeopleGrid.SelectedItems.Clear()
    End Sub
    ''' <summary>
    ''' Double-clicking adds the single selected person, using the same duplicate check as the Add
    ''' button.
    ''' </summary>
    Private Sub PeopleGrid_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles PeopleGrid.MouseDoubleClick
        If PeopleGrid.SelectedItem IsNot Nothing Then
            Dim Grabbed = TryCast(PeopleGrid.SelectedItem, Person)

            If Grabbed IsNot Nothing Then
                Dim FilterIndex As Integer = CurrentReport.PeopleFilters.ToList.FindIndex(Function(f) f.Filter_ID = Grabbed.ID)

                If FilterIndex = -1 Then CurrentReport.PeopleFilters.Create(Grabbed.ID, ReportFilterType.Person)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Mirrors the select-all check box onto the search grid: checked selects every row, and
    ''' unchecked clears the selection.
    ''' </summary>
    Private Sub SelectAllSearch(sender As Object, e As RoutedEventArgs)
        If SearchSelectAll.IsChecked Then
            PeopleGrid.SelectAll()
        Else
            PeopleGrid.SelectedItems.Clear()
        End If
    End Sub
    Private Sub PeopleGrid_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PeopleGrid.SelectionChanged
        ' The check box shows checked only when every row is selected and at least one exists. For
        ' example, 5 of 5 gives checked, 4 of 5 gives unchecked, and an empty grid stays
        ' unchecked.
        If PeopleGrid.SelectedItems.Count = PeopleGrid.Items.Count AndAlso PeopleGrid.Items.Count <> 0 Then
            SearchSelectAll.IsChecked = True
        Else
            SearchSelectAll.IsChecked = False
        End If
    End Sub
    Private Sub SelectAllReportPeople(sender As Object, e As RoutedEventArgs)
        If ReportPeopleSelectAll.IsChecked Then
            SelectedPeopleGrid.SelectAll()
        Else
            SelectedPeopleGrid.SelectedItems.Clear()
        End If
    End Sub
    ''' <summary>
    ''' This one handler serves both ManipulationStarted and SelectionChanged, so it takes
    ''' EventArgs. It keeps ReportPeopleSelectAll in step with the report grid by the same
    ''' all-selected, non-empty rule.
    ''' </summary>
    Private Sub SelectedPeopleGrid_ManipulationStarted(sender As Object, e As EventArgs) Handles SelectedPeopleGrid.ManipulationStarted, SelectedPeopleGrid.SelectionChanged
        If SelectedPeopleGrid.SelectedItems.Count = SelectedPeopleGrid.Items.Count AndAlso SelectedPeopleGrid.Items.Count <> 0 Then
            ReportPeopleSelectAll.IsChecked = True
        Else
            ReportPeopleSelectAll.IsChecked = False
        End If
    End Sub
#End Region

#End Region


    ''' <summary>
    ''' In automatic mode, the first load runs a search. The ItemsSource binding is then pushed to
    ''' the target again. This requires ItemsSource to be bound, because GetBindingExpression
    ''' returns Nothing otherwise.
    ''' </summary>
    Private Sub PeopleGrid_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGrid.Loaded
        If Not ManualSearch Then SearchPeople()
        PeopleGrid.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End Sub
#Region "Credentials Page"
    Private Sub CredentialGridView_DataLoaded(sender As Object, e As EventArgs) Handles CredentialGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub
        ' UpdateCredentialGridView sets ItemsSource, which can raise DataLoaded again. The flag
        ' stops that re-entry.
        If UpdatingCredentials = True Then Exit Sub

        UpdateCredentialGridView()
    End Sub
    ''' <summary>
    ''' Turns user selection changes into credential filter edits: removals are handled before
    ''' additions, and duplicates are skipped. Changes made by UpdateCredentialGridView are ignored
    ''' through UpdatingCredentials.
    ''' </summary>
    Private Sub CredentialGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles CredentialGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.CredentialFilters Is Nothing Then Exit Sub
        If UpdatingCredentials = True Then Exit Sub

        Dim ToCheck As DataRowView
        Dim FilterCheck As TransactionReportFilter

        For Each ToCheck In e.RemovedItems
            ' Rows in this grid must have a Guid "ID" column. That ID is stored as the filter's
            ' Filter_ID.
            Dim ToRemove = CType(ToCheck("ID"), Guid)

            FilterCheck = CurrentReport.CredentialFilters.ToList.Find(Function(f) f.Filter_ID = ToRemove)

            If FilterCheck IsNot Nothing Then CurrentReport.CredentialFilters.Remove(FilterCheck)
        Next


        For Each ToCheck In e.AddedItems

            Dim ToAdd = CType(ToCheck("ID"), Guid)
            Dim FilterIndex = CurrentReport.CredentialFilters.ToList.FindIndex(Function(f) f.Filter_ID = ToAdd)

            If FilterIndex = -1 Then
                CurrentReport.CredentialFilters.Create(ToAdd, ReportFilterType.Credential)
            End If
        Next

        ' Columns can be sorted and filtered only while the report holds no credential filters.
        ' For example, picking the first credential turns both off on every column, and
        ' deselecting the last one turns them back on.
        Dim MakeSortable As Boolean = True

        If CurrentReport.CredentialFilters.Count > 0 Then MakeSortable = False

        For Each col As Telerik.Windows.Controls.GridViewColumn In CredentialGridView.Columns
            col.IsSortable = MakeSortable
            col.IsFilterable = MakeSortable
        Next
    End Sub

    ''' <summary>
    ''' When saved credential filters exist, the grid shows only those credentials, all selected.
    ''' Otherwise the grid is emptied, unless it is already showing the latest search results.
    ''' Callers must ensure CurrentReport is not Nothing.
    ''' </summary>
    Private Sub UpdateCredentialGridView()

        If CredentialGridView Is Nothing Then Exit Sub
        ' While this flag is set, SelectAll and the ItemsSource swaps don't go through
        ' SelectionChanged to rewrite the filters they are displaying.
        UpdatingCredentials = True


        If CurrentReport.CredentialFilters.Count > 0 Then
            CredentialGridView.ItemsSource = Nothing
            CredentialGridView.ItemsSource = CurrentReport.GetSavedCredentials()
            CredentialGridView.SelectAll()
        Else
            If CredentialGridView.ItemsSource IsNot SearchedReportCredentials Then
                CredentialGridView.ItemsSource = Nothing
            End If
        End If

        UpdatingCredentials = False
    End Sub
    Private Sub SearchCredentialsButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchCredentialsButton.Click
        ' Unselecting here passes the removed rows through CredentialGridView_SelectionChanged,
        ' which drops their credential filters before the grid is emptied.
        CredentialGridView.UnselectAll()
        CredentialGridView.ItemsSource = Nothing

        Dim SelectedSite As Guid = Nothing
        ' Index 0 stands for no specific site. For example, if the list holds exactly two entries
        ' and index 0 is chosen, the site at index 1 is used anyway. With more entries, index 0
        ' leaves SelectedSite as Guid.Empty.
        If CredentialSiteFilterComboBox.SelectedIndex > 0 Then
            SelectedSite = CType(CredentialSiteFilterComboBox.SelectedItem, Site).ID
        ElseIf (CredentialSiteFilterComboBox.Items.Count = 2) Then
            SelectedSite = (CType(CredentialSiteFilterComboBox.Items(1), Site)).ID
        End If

        ' CredentialSearchCriteria is disposable, so it lives only for this one search. The
        ' results are kept in SearchedReportCredentials, which UpdateCredentialGridView checks
        ' before clearing the grid.
        Using Criteria = New CredentialSearchCriteria
            Criteria.ReturnType = CredentialSearchCriteria.CredentialReturnType.CredentialInfo
            If ActiveCredentialsOnlyCheckBox.IsChecked Then
                Criteria.AnyActiveType = ActiveType.ActiveOnly
            Else
                Criteria.AnyActiveType = ActiveType.All
            End If

            If IncludeDeletedCredentialsCheckBox.IsChecked Then
                Criteria.DeleteState = DeleteState.All
            Else
                Criteria.DeleteState = DeleteState.NotDeleted
            End If

            Criteria.CardNumber = CredentialNumberFilter.Text.Trim
            Criteria.PINNumber = PINNumberFilter.Text.Trim
            Criteria.GroupName = GroupNameFilter.Text.Trim
            Criteria.OwnerName = PersonNameFilter.Text.Trim
            ' Guid.Empty, which is what Nothing gives a Guid, means no site was picked, so SiteIDs
            ' gets no entry.
            If SelectedSite <> Guid.Empty Then Criteria.SiteIDs.Add(SelectedSite)

            SearchedReportCredentials = Criteria.Search()
        End Using
        CredentialGridView.ItemsSource = SearchedReportCredentials
    End Sub
    Private Sub ClearCredentialsButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearCredentialsButton.Click
        ClearCredentialsFilter()
    End Sub
    ''' <summary>
    ''' Resets every credential search input to its default and empties the grid. It doesn't touch
    ''' the report's credential filters.
    ''' </summary>
    Private Sub ClearCredentialsFilter()
        CredentialNumberFilter.Clear()
        PINNumberFilter.Clear()
        PersonNameFilter.Clear()
        GroupNameFilter.Clear()
        CredentialSiteFilterComboBox.SelectedIndex = 0
        ActiveCredentialsOnlyCheckBox.IsChecked = False
        IncludeDeletedCredentialsCheckBox.IsChecked = False
        CredentialGridView.ItemsSource = Nothing

        Dim Criteria = TryCast(FindResource("SearchCriteria"), CredentialSearchCriteria)
        If Criteria Is Nothing Then Return
        Criteria.ClearSearchCriteria()

    End Sub


#End Region

#Region "Panel Page"
    Private Sub PanelGridView_DataLoaded(sender As Object, e As EventArgs) Handles PanelGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub

        UpdatePanelGridView()
    End Sub
    ''' <summary>
    ''' Panel rows map one to one onto Panel-type entries in DeviceFilters. Deselecting removes the
    ''' matching entry, and selecting adds one unless any device filter already has that ID.
    ''' </summary>
    Private Sub PanelGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles PanelGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        If UpdatingPanels = True Then Exit Sub

        Dim ToCheck As DataRowView
        Dim FilterCheck As TransactionReportFilter

        For Each ToCheck In e.RemovedItems
            Dim ToRemove = CType(ToCheck("ID"), Guid)

            FilterCheck = CurrentReport.DeviceFilters.ToList.Find(Function(f) f.Filter_ID = ToRemove)

            If FilterCheck IsNot Nothing Then CurrentReport.DeviceFilters.Remove(FilterCheck)
        Next

        For Each ToCheck In e.AddedItems
            Dim ToAdd = CType(ToCheck("ID"), Guid)
            Dim FilterIndex As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = ToAdd)

            If FilterIndex = -1 Then CurrentReport.DeviceFilters.Create(ToAdd, ReportFilterType.Panel)
        Next
    End Sub

    ''' <summary>
    ''' Reselects the panel rows whose ID appears in DeviceFilters. For example, with filters for
    ''' panels A and C and grid rows A, B and C, rows A and C end up selected.
    ''' </summary>
    Private Sub UpdatePanelGridView()
        If PanelGridView Is Nothing Then Exit Sub

        ' Without the flag, UnselectAll would reach PanelGridView_SelectionChanged and delete
        ' every saved panel filter before the loop could reselect them.
        UpdatingPanels = True
        PanelGridView.UnselectAll()

        If CurrentReport.DeviceFilters.Count > 0 Then

            If PanelGridView.Items.Count > 0 Then
                For Each record As DataRowView In PanelGridView.Items

                    Dim RecordID = CType(record("ID"), Guid)
                    Dim FilterIndex As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = RecordID)

                    If FilterIndex >= 0 Then PanelGridView.SelectedItems.Add(record)
                Next
            End If

        End If

        UpdatingPanels = False

    End Sub
#End Region

#Region "Door Page"

    Private Sub DoorGridView_DataLoaded(sender As Object, e As EventArgs) Handles DoorGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub

        UpdateDoorGridView()
    End Sub
    ''' <summary>
    ''' Door selection also carries the door's readers. DoorReaders must supply Guid "Door_ID" and
    ''' "Reader_ID" columns. For example, selecting door D with readers R1 and R2 creates three
    ''' filters (Door D, Reader R1 and Reader R2), and deselecting D removes all three.
    ''' </summary>
    Private Sub DoorGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles DoorGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        If UpdatingDoors = True Then Exit Sub

        Dim ToCheck As DataRowView
        Dim FilterCheck, FilterCheck1 As TransactionReportFilter

        For Each ToCheck In e.RemovedItems
            Dim ToRemove = CType(ToCheck("ID"), Guid)
            FilterCheck = CurrentReport.DeviceFilters.ToList.Find(Function(f) f.Filter_ID = ToRemove)

            ' Reader filters are removed only when a filter for the door itself was found and
            ' removed.
            If FilterCheck IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(FilterCheck)

                'Remove the readers.
                For Each ReaderRow As DataRow In DoorReaders.Rows
                    If CType(ReaderRow("Door_ID"), Guid) = ToRemove Then
                        Dim ReaderID = CType(ReaderRow("Reader_ID"), Guid)
                        FilterCheck1 = CurrentReport.DeviceFilters.ToList.Find(Function(f) f.Filter_ID = ReaderID)
                        If FilterCheck1 IsNot Nothing Then
                            CurrentReport.DeviceFilters.Remove(FilterCheck1)
                        End If
                    End If
                Next
            End If
        Next

        For Each ToCheck In e.AddedItems
            Dim ToAdd = CType(ToCheck("ID"), Guid)
            Dim FilterIndex As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = ToAdd)

            ' Readers are added only when the door filter is new. A reader that already has a
            ' filter is not duplicated.
            If FilterIndex = -1 Then
                CurrentReport.DeviceFilters.Create(ToAdd, ReportFilterType.Door)

                'Add the readers.
                For Each ReaderRow As DataRow In DoorReaders.Rows
                    If CType(ReaderRow("Door_ID"), Guid) = ToAdd Then

                        Dim ReaderID = CType(ReaderRow("Reader_ID"), Guid)
                        Dim FilterIndex1 As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = ReaderID)
                        If FilterIndex1 = -1 Then CurrentReport.DeviceFilters.Create(ReaderID, ReportFilterType.Reader)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' This is the same resync as the panel grid. DeviceFilters holds panels, doors, readers and
    ''' EPlex doors together, and only Filter_ID is compared, so a row is selected whenever any
    ''' filter has its ID.
    ''' </summary>
    Private Sub UpdateDoorGridView()
        If DoorGridView Is Nothing Then Exit Sub

        UpdatingDoors = True
        ' UnselectAll runs under UpdatingDoors, so clearing the grid doesn't strip door and reader
        ' filters from the report.
        DoorGridView.UnselectAll()

        If CurrentReport.DeviceFilters.Count > 0 Then

            If DoorGridView.Items.Count > 0 Then

                For Each record As DataRowView In DoorGridView.Items
                    Dim RecordID = CType(record("ID"), Guid)
                    Dim FilterIndex As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = RecordID)

                    If FilterIndex >= 0 Then
                        DoorGridView.SelectedItems.Add(record)
                    End If

                Next

            End If

        End If

        UpdatingDoors = False

    End Sub

#End Region

#Region "Eplex Door Page"

    Private Sub EplexDoorGridView_DataLoaded(sender As Object, e As EventArgs) Handles EPlexDoorGridView.DataLoaded
        If CurrentReport Is Nothing Then Exit Sub

        UpdateEPlexDoorGridView()
    End Sub

    ''' <summary>
    ''' EPlex doors follow the panel pattern, using the EplexDoor filter type. No reader filters are
    ''' added or removed alongside them.
    ''' </summary>
    Private Sub EPlexDoorGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles EPlexDoorGridView.SelectionChanged
        If CurrentReport Is Nothing Then Exit Sub
        If CurrentReport.DeviceFilters Is Nothing Then Exit Sub
        ' UpdateEPlexDoorGridView sets this flag while it resyncs, so its own selection changes
        ' are not turned into filter edits here.
        If UpdatingEPlexDoors = True Then Exit Sub

        Dim ToCheck As DataRowView
        Dim FilterCheck As TransactionReportFilter

        For Each ToCheck In e.RemovedItems
            Dim ToRemove = CType(ToCheck("ID"), Guid)
            FilterCheck = CurrentReport.DeviceFilters.ToList.Find(Function(f) f.Filter_ID = ToRemove)

            If FilterCheck IsNot Nothing Then
                CurrentReport.DeviceFilters.Remove(FilterCheck)
            End If
        Next

        For Each ToCheck In e.AddedItems
            Dim ToAdd = CType(ToCheck("ID"), Guid)
            Dim FilterIndex As Integer = CurrentReport.DeviceFilters.ToList.FindIndex(Function(f) f.Filter_ID = ToAdd)

            If FilterIndex = -1 Then
                CurrentReport.DeviceFilters.Create(ToAdd, ReportFilterType.EplexDoor)
            End If
        Next
    End Sub

#End Region

End Class
