' Runs a WPF setup page where each group's time zone is edited for every reader, floor, E-Plex
' door and BEST door, spread over four tabs. Each tab pairs an advanced grid with a basic view,
' which is a group list driving a detail grid, and Telerik FilterDescriptors are rebuilt on each
' selection change to narrow the detail grids to the chosen group and to the chosen ACU, bank,
' door group or BEST door group. Apply buttons stamp the chosen time zone onto the selected rows.
' Copy and paste move time zones between groups by matching device IDs through the shared
' _copiedGroupAccessLevels list, which is emptied when the context, tab or bank changes.
' _selectedGroup carries the last chosen group across the four basic views. Leaving the page goes
' through the navigation handler and ConfirmExit, which offers Save or RejectChanges when any of
' the four collections was modified.
Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools
Imports Valvivio.Enums

Partial Public Class GroupAccessLevelsSetup
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Tags which site collection a copy came from. CopyGroupAccessSettings picks the source
    ''' collection by it, and gal_paste_Click recovers it from the run-time type of the first copied
    ''' item.
    ''' </summary>
    Private Enum GroupAccessLevelsType
        Door
        Elevator
        EPlex
        BEST
    End Enum

    ''' <summary>
    ''' Rows of one group taken by the last copy. GroupAccessLevel has subclasses, so it is a class
    ''' and the list holds references to the site's own rows. A paste therefore reads each source
    ''' row's TimeZone as it is at paste time, including edits made after the copy.
    ''' </summary>
    Private _copiedGroupAccessLevels As New List(Of GroupAccessLevel)

    ''' <summary>
    ''' The last non-Nothing selection from any of the four basic group grids. The grids' Loaded
    ''' handlers re-apply it, so switching tabs keeps the same group selected.
    ''' SetDefaultSelectedGroup seeds it with the first active group.
    ''' </summary>
    Dim _selectedGroup As Group
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property
    ''' <summary>
    ''' Created with Owner set to this control at field initialisation.
    ''' SitesListing_SelectionChanged forwards to it before applying this page's defaults.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

    ''' <summary>
    ''' The getter reads only the door tab's checkbox, but the setter writes the same value to all
    ''' four tabs' checkboxes. Setting it therefore keeps every tab in the same view mode.
    ''' </summary>
    Friend Property AdvancedView As Boolean
        Get
            Return ShowAdvancedView.IsChecked.Value
        End Get
        Set(ByVal value As Boolean)
            ShowAdvancedView.IsChecked = value
            ShowAdvancedEPlexView.IsChecked = value
            ShowAdvancedBestView.IsChecked = value
            ShowAdvancedElevatorView.IsChecked = value
        End Set
    End Property

    ''' <summary>
    ''' False until a copy finds at least one row for its group. Copying a group with no rows in
    ''' that collection leaves it False, and gal_paste_Click then exits at once.
    ''' </summary>
    Public ReadOnly Property HasCopiedGroupAccessLevels As Boolean
        Get
            Return _copiedGroupAccessLevels.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Runs each time the page loads. It refreshes the permission-driven bindings, re-subscribes to
    ''' navigation so leaving goes through ConfirmExit, and re-filters the two door time zone views
    ''' against the current door group selections.
    ''' </summary>
    Private Sub GroupSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()

        ' NavigationService_Navigating removes this handler once leaving is confirmed, so each
        ' load must add it again.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        'move focus to the top tab, so that the tab body doesn't start by being in focus
        DoorGroupAccessLevelsSetupTab.Focus()

        ' A CollectionViewSource has no View until its source is bound. Calling Refresh on the
        ' View re-runs the view's Filter handler, so the time zone list follows the door group
        ' chosen elsewhere.
        Dim EPlexcvs = CType(EPlexDoorGroupAccessLevelsSetupControl.FindResource("EPlexTimeZonesCVS"), CollectionViewSource)
        If EPlexcvs IsNot Nothing AndAlso EPlexcvs.View IsNot Nothing Then
            EPlexcvs.View.Refresh()
        End If

        Dim bestcvs As CollectionViewSource = CType(BestDoorGroupAccessLevelsSetupControl.FindResource("BestTimeZonesCVS"), CollectionViewSource)

        If bestcvs IsNot Nothing AndAlso bestcvs.View IsNot Nothing Then
            bestcvs.View.Refresh()
        End If
    End Sub


    ''' <summary>
    ''' Makes bindings re-read their sources, without rebuilding the page, for tab visibility, each
    ''' realised row's IsEnabled, time zone column visibility, the time zone grids and the four
    ''' destination columns. Called on every load.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        DoorGroupAccessLevelsSetupTab.GetBindingExpression(VisibilityProperty).UpdateTarget()

        ' ContainerFromItem returns Nothing for rows whose containers have not been generated,
        ' such as virtualised rows. Those rows are skipped and take their binding value when they
        ' are created.
        Dim collection = TryCast(GroupAccessLevelsGrid.ItemsSource, IEnumerable)

        If collection IsNot Nothing Then
            For Each entry In collection
                Dim rw = TryCast(GroupAccessLevelsGrid.ItemContainerGenerator.ContainerFromItem(entry), GridViewRow)
                If rw IsNot Nothing Then
                    rw.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        ' Column visibility has its own binding, separate from the rows. Updating the rows does
        ' not touch the column.
        TimeZoneComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()


        ' Same row-by-row refresh for the basic-view reader grid.
        Dim ReaderCollection = TryCast(BasicViewReaders.ItemsSource, IEnumerable)

        If ReaderCollection IsNot Nothing Then
            For Each entry In ReaderCollection
                Dim rw = TryCast(BasicViewReaders.ItemContainerGenerator.ContainerFromItem(entry), GridViewRow)
                If rw IsNot Nothing Then
                    rw.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        TimeZoneReadersComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        ' The door time zone grid binds both Visibility and IsEnabled, so both expressions are
        ' pushed.
        DoorGALTimeZoneGrid.GetBindingExpression(VisibilityProperty).UpdateTarget()
        DoorGALTimeZoneGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        ElevatorGroupAccessLevelsSetupTab.GetBindingExpression(VisibilityProperty).UpdateTarget()

        ' The elevator tab repeats the door-tab steps for its advanced grid and then for the basic
        ' floor grid.
        Dim collection2 = TryCast(ElevatorGroupAccessLevelsGrid.ItemsSource, IEnumerable)

        If collection2 IsNot Nothing Then
            For Each entry In collection2
                Dim rw = TryCast(ElevatorGroupAccessLevelsGrid.ItemContainerGenerator.ContainerFromItem(entry), GridViewRow)
                If rw IsNot Nothing Then
                    rw.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        TimeZoneElevatorsComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()


        Dim FloorCollection = TryCast(BasicViewFloors.ItemsSource, IEnumerable)

        If FloorCollection IsNot Nothing Then
            For Each entry In FloorCollection
                Dim rw = TryCast(BasicViewFloors.ItemContainerGenerator.ContainerFromItem(entry), GridViewRow)
                If rw IsNot Nothing Then
                    rw.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        TimeZoneFloorsComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        ElevatorGALTimeZoneGrid.GetBindingExpression(VisibilityProperty).UpdateTarget()
        ElevatorGALTimeZoneGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        ' Front and rear destination columns exist in both the advanced and basic elevator grids.
        ' All four are refreshed.
        DestinationFrontCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        DestinationRearCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        BasicDestFrontCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        BasicDestRearCol.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

    End Sub

    ''' <summary>
    ''' When a SiteViewModel arrives, the elevator controls are collapsed and the tab selection is
    ''' bounced to 0 and back so GroupSetupTabs_SelectionChanged recomputes visibility for the new
    ''' site. For example, index 2 goes to 0 and back to 2 and raises two selection changes. When
    ''' the index is already 0, neither assignment changes the selection.
    ''' </summary>
    Private Sub GroupAccessLevelsSetup_DataContextChanged(ByVal sender As System.Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        Using New WaitCursor()
            If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is SiteViewModel Then
                ElevatorGroupAccessLevelsSetupControls.Visibility = Visibility.Collapsed 'reset visibility
                'reset the selection (in case either tab is selected and componets are bound to DataContext)
                Dim index = GroupSetupTabs.SelectedIndex
                GroupSetupTabs.SelectedIndex = 0
                GroupSetupTabs.SelectedIndex = index
            End If
            ' Runs for any new DataContext, including Nothing, so a paste cannot apply rows copied
            ' under the previous context.
            _copiedGroupAccessLevels.Clear()

        End Using

    End Sub

    ''' <summary>
    ''' Casts sender to RadGridView and ignores a change to no selection. ResetFilters then acts
    ''' only when the sender is one of the four basic group grids.
    ''' </summary>
    Private Sub GroupGrid_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangeEventArgs)
        Using New WaitCursor()
            If CType(sender, RadGridView).SelectedItem IsNot Nothing Then
                ResetFilters(sender)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Writes the chosen door time zone onto selected rows. Advanced mode takes the rows selected
    ''' in the advanced grid and needs a chosen value. Basic mode takes the rows selected in the
    ''' reader grid and needs a selected group. Each mode clears the row selection afterwards, so
    ''' repeated clicks do not reapply silently.
    ''' </summary>
    Private Sub ApplyDoorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Using New WaitCursor()
            Try
                ' GetValueOrDefault treats an indeterminate checkbox (Nothing) as unchecked, which
                ' means basic mode.
                If ShowAdvancedView.IsChecked.GetValueOrDefault Then
                    'Apply selection from the top
                    If DoorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each gal As GroupAccessLevel In GroupAccessLevelsGrid.SelectedItems
                            gal.TimeZone = DoorGroupAccessLevelOptions.SelectedValue
                        Next
                        'Clear the selection after applying the selected value
                        GroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    'Apply selection from the bottom
                    Dim vm = TryCast(DataContext, SiteViewModel)
                    If vm IsNot Nothing AndAlso vm.Site IsNot Nothing Then
                        Dim site As Site = vm.Site
                        Dim Selectedgroup As Group = BasicViewGroups.SelectedItem
                        If Selectedgroup IsNot Nothing Then
                            'bottom grid
                            For Each GAL As GroupAccessLevel In BasicViewReaders.SelectedItems
                                ' Rows in SelectedItems that are Nothing are skipped. Each
                                ' remaining row's TimeZone setter runs in turn, so a
                                ' ValidationException stops the loop at that row, leaving earlier
                                ' rows changed.
                                If GAL IsNot Nothing Then GAL.TimeZone = DoorGroupAccessLevelOptions.SelectedValue
                            Next
                        End If

                        ' Setting Nothing and then the same group raises SelectionChanged twice,
                        ' so subscribers see the group freshly selected.
                        ' BasicViewGroups_SelectionChanged and GroupGrid_SelectionChanged both
                        ' ignore the intermediate Nothing, so _selectedGroup is kept.
                        BasicViewGroups.SelectedItem = Nothing
                        BasicViewGroups.SelectedItem = Selectedgroup

                        'Clear the selection after applying the selected value
                        BasicViewReaders.SelectedItems.Clear()
                    End If
                End If
            Catch vex As ValidationException
                ' A ValidationException's own message is shown to the user. Any other exception
                ' gets the generic SaveError text. Both are logged as a header, a newline,
                ' ToString, a newline and the stack trace.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Door Group Access Levels Error", Environment.NewLine, vex.ToString, vex.StackTrace))
                MessageBox.Show(vex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim err As String = ResourceTools.GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Door Group Access Levels Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Elevator counterpart of ApplyDoorGroupAccessLevel_Click. Advanced mode uses
    ''' ElevatorGroupAccessLevelsGrid. Basic mode uses BasicViewFloors and needs a group selected in
    ''' BasicViewElevatorGroups.
    ''' </summary>
    Private Sub ApplyElevatorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Using New WaitCursor()
            Try
                ' Reads only the elevator tab's checkbox, which AdvancedView keeps in step with
                ' the others.
                If ShowAdvancedElevatorView.IsChecked.GetValueOrDefault Then
                    'Apply selection from the top
                    If ElevatorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each gal As GroupAccessLevel In ElevatorGroupAccessLevelsGrid.SelectedItems
                            gal.TimeZone = ElevatorGroupAccessLevelOptions.SelectedValue
                        Next
                        'Clear the selection after applying the selected value
                        ElevatorGroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    'Apply selection from the bottom
                    Dim vm = TryCast(DataContext, SiteViewModel)
                    If vm IsNot Nothing AndAlso vm.Site IsNot Nothing Then
                        Dim site As Site = vm.Site
                        Dim Selectedgroup As Group = BasicViewElevatorGroups.SelectedItem
                        If Selectedgroup IsNot Nothing Then
                            'bottom grid
                            For Each GAL As GroupAccessLevel In BasicViewFloors.SelectedItems
                                If GAL IsNot Nothing Then GAL.TimeZone = ElevatorGroupAccessLevelOptions.SelectedValue
                            Next
                        End If
                        ' The Nothing-then-same reselection raises SelectionChanged again on the
                        ' elevator group grid, as in the door handler.
                        BasicViewElevatorGroups.SelectedItem = Nothing
                        BasicViewElevatorGroups.SelectedItem = Selectedgroup


                        'Clear the selection after applying the selected value
                        BasicViewFloors.SelectedItems.Clear()
                    End If
                End If
            Catch vex As ValidationException
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Elevator Group Access Levels Error", Environment.NewLine, vex.ToString, vex.StackTrace))
                MessageBox.Show(vex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim err As String = ResourceTools.GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Elevator Group Access Levels Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' E-Plex counterpart. Advanced mode writes to rows selected in EPlexGroupAccessLevelsGrid.
    ''' Basic mode writes to rows selected in BasicViewEPlexDoors when an E-Plex group is selected.
    ''' </summary>
    Private Sub ApplyEPlexDoorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Using New WaitCursor()
            Try
                If ShowAdvancedEPlexView.IsChecked.GetValueOrDefault Then
                    'Apply selection from the top
                    If EPlexDoorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each gal As GroupAccessLevel In EPlexGroupAccessLevelsGrid.SelectedItems
                            gal.TimeZone = EPlexDoorGroupAccessLevelOptions.SelectedValue
                        Next
                        'Clear the selection after applying the selected value
                        EPlexGroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    'Apply selection from the bottom
                    Dim vm = TryCast(DataContext, SiteViewModel)
                    If vm IsNot Nothing AndAlso vm.Site IsNot Nothing Then
                        Dim site As Site = vm.Site
                        Dim Selectedgroup As Group = BasicViewEPlexGroups.SelectedItem
                        If Selectedgroup IsNot Nothing Then
                            'bottom grid
                            For Each GAL As GroupAccessLevel In BasicViewEPlexDoors.SelectedItems
                                If GAL IsNot Nothing Then GAL.TimeZone = EPlexDoorGroupAccessLevelOptions.SelectedValue
                            Next
                        End If
                        ' Re-selecting the same E-Plex group raises SelectionChanged, which
                        ' BasicViewEPlexGroups_SelectionChanged records in _selectedGroup.
                        BasicViewEPlexGroups.SelectedItem = Nothing
                        BasicViewEPlexGroups.SelectedItem = Selectedgroup

                        'Clear the selection after applying the selected value
                        BasicViewEPlexDoors.SelectedItems.Clear()
                    End If
                End If
            Catch vex As ValidationException
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set E-Plex Door Group Access Levels Error", Environment.NewLine, vex.ToString, vex.StackTrace))
                MessageBox.Show(vex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim err As String = ResourceTools.GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set E-Plex Door Group Access Levels Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' BEST counterpart. Advanced mode writes to rows selected in BestGroupAccessLevelsGrid. Basic
    ''' mode writes to rows selected in BasicViewBestDoors when a group is selected in
    ''' BasicViewBestGroups.
    ''' </summary>
    Private Sub ApplyBestDoorGroupAccessLevel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Using New WaitCursor()
            Try
                If ShowAdvancedBestView.IsChecked.GetValueOrDefault Then
                    'Apply selection from the top
                    If BestDoorGroupAccessLevelOptions.SelectedValue IsNot Nothing Then
                        For Each gal As GroupAccessLevel In BestGroupAccessLevelsGrid.SelectedItems
                            gal.TimeZone = BestDoorGroupAccessLevelOptions.SelectedValue
                        Next
                        'Clear the selection after applying the selected value
                        BestGroupAccessLevelsGrid.SelectedItems.Clear()
                    End If
                Else
                    'Apply selection from the bottom
                    Dim vm = TryCast(DataContext, SiteViewModel)
                    If vm IsNot Nothing AndAlso vm.Site IsNot Nothing Then
                        Dim site As Site = vm.Site
                        Dim Selectedgroup As Group = BasicViewBestGroups.SelectedItem
                        If Selectedgroup IsNot Nothing Then
                            'bottom grid
                            For Each GAL As GroupAccessLevel In BasicViewBestDoors.SelectedItems
                                If GAL IsNot Nothing Then GAL.TimeZone = BestDoorGroupAccessLevelOptions.SelectedValue
                            Next
                        End If
                        ' Same reselection step for the BEST group grid. The intermediate Nothing
                        ' is ignored by its SelectionChanged handler.
                        BasicViewBestGroups.SelectedItem = Nothing
                        BasicViewBestGroups.SelectedItem = Selectedgroup


                        'Clear the selection after applying the selected value
                        BasicViewBestDoors.SelectedItems.Clear()
                    End If
                End If
            Catch vex As ValidationException
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Best Door Group Access Levels Error", Environment.NewLine, vex.ToString, vex.StackTrace))
                MessageBox.Show(vex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim err As String = ResourceTools.GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Set Best Door Group Access Levels Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End Using

    End Sub

    ''' <summary>
    ''' Rebuilds elevator filters for a new bank. The basic floor grid gets Group.ID of the selected
    ''' group, and the advanced grid gets Group.Active = True. A real Bank then adds Floor.Parent.ID
    ''' to both. The null check covers the event firing before the grid field exists.
    ''' </summary>
    Private Sub BankOptions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If BasicViewFloors IsNot Nothing Then
            Using New WaitCursor
                Dim filter = New FilterDescriptor With {.Member = "Group.ID", .Operator = FilterOperator.IsEqualTo}
                If BasicViewElevatorGroups.SelectedItem IsNot Nothing Then
                    ' With no group selected, the descriptor keeps no Value, and the grid is
                    ' filtered against that unset value.
                    filter.Value = CType(BasicViewElevatorGroups.SelectedItem, Group).ID
                End If
                Dim filteractive = New FilterDescriptor With {.Member = "Group.Active", .Operator = FilterOperator.IsEqualTo, .Value = True}
                ElevatorGroupAccessLevelsGrid.FilterDescriptors.Clear()
                BasicViewFloors.FilterDescriptors.Clear()
                BasicViewFloors.FilterDescriptors.Add(filter)
                ElevatorGroupAccessLevelsGrid.FilterDescriptors.Add(filteractive)
                ' Clears the copy because a copied set no longer lines up with the floors the user
                ' now sees.
                _copiedGroupAccessLevels.Clear()


                ' A selection that is a ComboBoxItem rather than a Bank adds no bank filter. For
                ' example, choosing bank B with group G selected leaves floors matching both G and
                ' B, while a ComboBoxItem leaves all of G's floors.
                If Not TypeOf (BankOptions.SelectedItem) Is ComboBoxItem AndAlso BankOptions.SelectedItem IsNot Nothing Then
                    Dim filter2 = New FilterDescriptor With {.Member = "Floor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(BankOptions.SelectedItem, Bank).ID}
                    BasicViewFloors.FilterDescriptors.Add(filter2)
                    Dim filter3 = New FilterDescriptor With {.Member = "Floor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(BankOptions.SelectedItem, Bank).ID}
                    ElevatorGroupAccessLevelsGrid.FilterDescriptors.Add(filter3)
                End If

            End Using
        End If
    End Sub
    ''' <summary>
    ''' Recomputes which tab content or "no groups" message is visible whenever the selected tab
    ''' changes. The OriginalSource check is needed because SelectionChanged is a bubbling routed
    ''' event, raised as well by combo boxes and grids inside the tabs.
    ''' </summary>
    Private Sub GroupSetupTabs_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Using New WaitCursor()
            If Object.Equals(e.OriginalSource, GroupSetupTabs) Then 'process only if the tab control selection has changed

                'reset selection
                _copiedGroupAccessLevels.Clear()


                'Enables or disables the Tab contents depending on whether there are any active groups

                Dim selectedtab = CType(GroupSetupTabs.SelectedItem, TabItem)



                'determine if active groups exist
                Dim svm = TryCast(DataContext, SiteViewModel)

                ' True when any site group is Active. The door and elevator tabs use it as is. The
                ' E-Plex branch replaces it with whether ActiveEPlexGroups has any items, when
                ' that collection is not Nothing.
                Dim haveActiveDoorGroups As Boolean = False

                'figure out if there are active groups:
                If svm IsNot Nothing AndAlso svm.Site IsNot Nothing AndAlso svm.Site.Groups IsNot Nothing Then
                    haveActiveDoorGroups = svm.Site.Groups.FirstOrDefault(Function(x) x.Active) IsNot Nothing
                End If

                If selectedtab IsNot Nothing Then
                    Select Case selectedtab.Name
                        Case "DoorGroupAccessLevelsSetupTab"

                            'enable or disable the controls based on whether the AccessLevels collection is empty or not.
                            If svm.Site.DoorGroupAccessLevels IsNot Nothing Then
                                ' With rows present, the controls show only when active groups
                                ' exist, and the message shows otherwise. An existing but empty
                                ' collection changes neither visibility, so both keep their
                                ' earlier state.
                                If svm.Site.DoorGroupAccessLevels.Count > 0 Then
                                    DoorGroupAccessLevelsSetupControls.Visibility = If(haveActiveDoorGroups, Visibility.Visible, Visibility.Collapsed)
                                    noDoorGroupsMessage.Visibility = If(haveActiveDoorGroups, Visibility.Collapsed, Visibility.Visible)
                                End If
                            Else
                                noDoorGroupsMessage.Visibility = If(haveActiveDoorGroups, Visibility.Collapsed, Visibility.Visible)
                            End If
                            Exit Select

                        ' With banks present, the elevator controls and message follow
                        ' haveActiveDoorGroups. With no banks, the message is hidden and the
                        ' controls stay as DataContextChanged left them, which is collapsed.
                        Case "ElevatorGroupAccessLevelsSetupTab"
                            If svm.Site.Banks IsNot Nothing Then
                                If svm.Site.Banks.Count > 0 Then
                                    ElevatorGroupAccessLevelsSetupControls.Visibility = If(haveActiveDoorGroups, Visibility.Visible, Visibility.Collapsed)
                                    noElevatorGroupsMessage.Visibility = If(haveActiveDoorGroups, Visibility.Collapsed, Visibility.Visible)
                                Else
                                    noElevatorGroupsMessage.Visibility = Visibility.Collapsed
                                End If
                            Else
                                noElevatorGroupsMessage.Visibility = Visibility.Collapsed
                            End If

                        ' E-Plex visibility depends on active E-Plex groups rather than on any
                        ' active group. For example, two active ordinary groups and no active
                        ' E-Plex group hide the E-Plex controls.
                        Case "EPlexGroupAccessLevelsSetupTab"
                            If svm IsNot Nothing AndAlso svm.ActiveEPlexGroups IsNot Nothing Then
                                haveActiveDoorGroups = svm.ActiveEPlexGroups.Count > 0
                            End If

                            'enable or disable the controls based on whether the AccessLevels collection is empty or not.
                            If svm.Site.EPlexGroupAccessLevels IsNot Nothing Then
                                If svm.Site.EPlexGroupAccessLevels.Count > 0 Then
                                    EPlexDoorGroupAccessLevelsSetupControl.Visibility = If(haveActiveDoorGroups, Visibility.Visible, Visibility.Collapsed)
                                    noEPlexGroupsMessage.Visibility = If(haveActiveDoorGroups, Visibility.Collapsed, Visibility.Visible)
                                End If
                            Else
                                noEPlexGroupsMessage.Visibility = If(haveActiveDoorGroups, Visibility.Collapsed, Visibility.Visible)
                            End If
                            Exit Select

                        ' Three outcomes for the BEST tab. With no BEST door groups, the
                        ' missing-groups message shows. With groups but no access-level rows, the
                        ' no-doors message shows. With both present, neither message shows. A
                        ' Nothing collection is treated like having no door groups.
                        Case "BestGroupAccessLevelsSetupTab"

                            'Uses the BEST door groups instead of the door groups

                            'enable or disable the controls based on whether the AccessLevels collection is empty or not.
                            If svm.Site.BestGroupAccessLevels IsNot Nothing Then
                                If svm.Site.BestDoorGroups.Count = 0 Then
                                    noBestDoorGroupsMessage.Visibility = Visibility.Visible
                                    noBestDoorsInSite.Visibility = Visibility.Collapsed
                                ElseIf svm.Site.BestGroupAccessLevels.Count = 0 Then
                                    noBestDoorsInSite.Visibility = Visibility.Visible
                                    noBestDoorGroupsMessage.Visibility = Visibility.Collapsed
                                Else
                                    noBestDoorGroupsMessage.Visibility = Visibility.Collapsed
                                    noBestDoorsInSite.Visibility = Visibility.Collapsed
                                End If

                            Else
                                noBestDoorGroupsMessage.Visibility = Visibility.Visible
                                noBestDoorsInSite.Visibility = Visibility.Collapsed

                            End If
                    End Select

                End If

                ' Marks the event handled so the tab change does not bubble further up to ancestor
                ' handlers.
                e.Handled = True
            End If
        End Using  'end of WaitCursor block

    End Sub

    ''' <summary>
    ''' Returns True when leaving may go ahead. It prompts only when the view model and all five
    ''' collections are present and at least one of the four access-level collections reports
    ''' WasModified. Yes returns Save's result, No rejects changes in all four collections and
    ''' returns True, and Cancel or closing the box returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim canProceed As Boolean = True

        Dim vm = TryCast(DataContext, SiteViewModel)
        If vm IsNot Nothing Then
            If vm.Site.Groups IsNot Nothing And vm.Site.DoorGroupAccessLevels IsNot Nothing And vm.Site.ElevatorGroupAccessLevels IsNot Nothing AndAlso vm.Site.EPlexGroupAccessLevels IsNot Nothing AndAlso vm.Site.BestGroupAccessLevels IsNot Nothing Then
                ' Uses Or, so every WasModified is read, and any single modified collection is
                ' enough to prompt.
                Dim HasChanges As Boolean = vm.Site.DoorGroupAccessLevels.WasModified Or vm.Site.ElevatorGroupAccessLevels.WasModified Or vm.Site.EPlexGroupAccessLevels.WasModified Or vm.Site.BestGroupAccessLevels.WasModified
                If HasChanges Then
                    Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                        Case MessageBoxResult.Yes
                            Using New WaitCursor
                                canProceed = Save()
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                ' Rejects all four collections, not just the modified ones. For
                                ' example, when only BEST rows changed and the user answers No,
                                ' every collection is reverted and leaving proceeds.
                                vm.Site.DoorGroupAccessLevels.RejectChanges()
                                vm.Site.ElevatorGroupAccessLevels.RejectChanges()
                                vm.Site.EPlexGroupAccessLevels.RejectChanges()
                                vm.Site.BestGroupAccessLevels.RejectChanges()
                            End Using
                        Case Else
                            canProceed = False
                    End Select
                End If
            End If
        End If

        Return canProceed
    End Function

    ''' <summary>
    ''' Saves the currently selected sites and groups
    ''' </summary>
    ''' <remarks></remarks>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        ' Returns True only when SaveGroupAccessLevels completes. The connection check runs first,
        ' then the role check, so a lost connection reports that before any permission message.
        Dim ret As Boolean = False
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return ret
        End If

        ' Needs the "Edit-GroupAccessLevels" role on the thread's current principal. Without it, a
        ' formatted message names this page and nothing is written.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-GroupAccessLevels") Then
            Dim Caption As String = ResourceTools.GetResource("GroupAccessLevels")
            Dim Message As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit"), Caption)
            MessageBox.Show(Message, Caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Return ret
        End If

        Dim vm = TryCast(DataContext, SiteViewModel)

        If vm IsNot Nothing Then
            Try
                vm.Site.SaveGroupAccessLevels()
                ret = True
            Catch sx As SecurityException
                Dim Caption As String = ResourceTools.GetResource("GroupAccessLevels")
                Dim Message As String = String.Format(ResourceTools.GetResource("NoPermissionToEdit"), Caption)
                MessageBox.Show(sx.Message, CStr(Caption), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException


                ' On a concurrency conflict, answering No refreshes the door and elevator
                ' collections without arguments and returns False. Answering Yes refreshes them
                ' with True and calls Save again, so each further conflict prompts again until it
                ' succeeds or the user answers No.
                Dim Caption As String = ResourceTools.GetResource("ConcurrencyExceptionTitle")
                Dim Message As String = ResourceTools.GetResource("ConcurrencyExceptionMessage")
                If MessageBox.Show(Message, Caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                    vm.Site.DoorGroupAccessLevels.Refresh()
                    vm.Site.ElevatorGroupAccessLevels.Refresh()
                Else
                    vm.Site.DoorGroupAccessLevels.Refresh(True)
                    vm.Site.ElevatorGroupAccessLevels.Refresh(True)
                    ret = Save()
                End If
            Catch dbEx As ValvivioDatabaseConnectionLostException
                ' Connection loss during the save shows the same message as the pre-check at the
                ' top of this method.
                MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioValidationException
                MessageBox.Show(ex.Message, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim err As String = ResourceTools.GetResource("SaveError")
                ' Unexpected errors are logged with the same header, ToString and stack trace
                ' layout as the Apply handlers, and the user sees the generic SaveError text.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                MessageBox.Show(err, ResourceTools.GetResource("GroupAccessLevels"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Refresh the TimeZones and Groups Collectioins
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        ' Reloads time zones and groups before the access-level collections that refer to them.
        ' The E-Plex door groups are refreshed just before the E-Plex and BEST access levels. Each
        ' call passes True, which RefreshDoorGroupAccessLevels names keepChanges.
        Dim vm = TryCast(DataContext, SiteViewModel)
        If vm IsNot Nothing Then
            If vm.Site.TimeZones IsNot Nothing Then vm.Site.TimeZones.Refresh(True)
            If vm.Site.Groups IsNot Nothing Then vm.Site.Groups.Refresh(True)
            vm.Site.RefreshDoorGroupAccessLevels(keepChanges:=True)
            vm.Site.RefreshElevatorGroupAccessLevels(True)
            If vm.Site.DoorGroups IsNot Nothing Then vm.Site.DoorGroups.Refresh(True) 'refresh the entire E-Plex Door Groups collection
            vm.Site.RefreshEPlexGroupAccessLevels(True)
            vm.Site.RefreshBestGroupAccessLevels(True)
        End If

    End Sub

    ''' <summary>
    ''' Sets the top BankOptions, DoorGroupOptions to at least have a default value. Sets the top DoorGroupAccessLevelOptions's default value depending on the value of Always, else None
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub SetDefaultSelectedGroup()

        ' Called after each site selection change. It gives empty combos and group grids a
        ' starting selection, clears all eight row selections, and resets the four time zone
        ' pickers from the site's DefaultTimeZone.
        If DataContext IsNot Nothing AndAlso TypeOf (DataContext) Is SiteViewModel Then

            ' Index 0 is the combo's first entry, which may be a placeholder ComboBoxItem that the
            ' filter handlers ignore.
            If BankOptions.SelectedItem Is Nothing Then
                BankOptions.SelectedIndex = 0
            End If
            If DoorGroupOptions.SelectedItem Is Nothing Then
                DoorGroupOptions.SelectedIndex = 0
            End If

            'Assign the group that was selected on a previous setup page:
            If BasicViewGroups.SelectedItem Is Nothing OrElse BasicViewElevatorGroups.SelectedItem Is Nothing OrElse BasicViewEPlexGroups.SelectedItem Is Nothing OrElse BasicViewBestGroups.SelectedItem Is Nothing Then


                If DirectCast(DataContext, SiteViewModel).Site.Groups IsNot Nothing Then
                    ' The first active group, or Nothing when none is active, also becomes
                    ' _selectedGroup so the grids' Loaded handlers can re-apply it.
                    Dim group As Group = DirectCast(DataContext, SiteViewModel).Site.Groups.FirstOrDefault(Function(x) x.Active)
                    _selectedGroup = group
                    If BasicViewGroups.SelectedItem Is Nothing Then
                        BasicViewGroups.SelectedItem = group
                        ' Sets the current item and also adds it to SelectedItems, so
                        ' multi-selection logic such as the Apply handlers sees the group as
                        ' selected.
                        BasicViewGroups.SelectedItems.Add(group)
                    End If
                    If BasicViewElevatorGroups.SelectedItem Is Nothing Then
                        BasicViewElevatorGroups.SelectedItem = group
                        BasicViewElevatorGroups.SelectedItems.Add(group)
                    End If

                    If BasicViewEPlexGroups.SelectedItem Is Nothing Then
                        'If there is no previously selected EPlex group, then find the first active EPlex group to be selected
                        group = DirectCast(DataContext, SiteViewModel).Site.Groups.FirstOrDefault(Function(x) x.IsEPlex AndAlso x.Active)
                        BasicViewEPlexGroups.SelectedItem = group
                        BasicViewEPlexGroups.SelectedItems.Add(group)
                    End If

                    If BasicViewBestGroups.SelectedItem Is Nothing Then
                        group = DirectCast(DataContext, SiteViewModel).Site.Groups.FirstOrDefault(Function(x) x.Active)
                        BasicViewBestGroups.SelectedItem = group
                        BasicViewBestGroups.SelectedItems.Add(group)
                    End If
                End If


            End If

            ' Clears every row selection in both views of all four tabs, so an Apply right after a
            ' site change touches no rows.
            BasicViewReaders.SelectedItems.Clear()
            GroupAccessLevelsGrid.SelectedItems.Clear()
            BasicViewFloors.SelectedItems.Clear()
            ElevatorGroupAccessLevelsGrid.SelectedItems.Clear()
            BasicViewEPlexDoors.SelectedItems.Clear()
            EPlexGroupAccessLevelsGrid.SelectedItems.Clear()
            BasicViewBestDoors.SelectedItems.Clear()
            BestGroupAccessLevelsGrid.SelectedItems.Clear()
            ' Picks the first BEST door group when one exists. Otherwise -1 leaves the combo
            ' empty, and BestFilteredTimeZonesCVS_Filter then accepts nothing.
            If CType(Me.DataContext, SiteViewModel).Site.BestDoorGroups.Count > 0 Then
                BestDoorGroupOptions.SelectedIndex = 0
            Else
                BestDoorGroupOptions.SelectedIndex = -1
            End If


            DoorGroupAccessLevelOptions.SelectedValue = CType(Me.DataContext, SiteViewModel).Site.DefaultTimeZone
            ElevatorGroupAccessLevelOptions.SelectedValue = CType(Me.DataContext, SiteViewModel).Site.DefaultTimeZone
            ' E-Plex gets NotApplicable only when the site default is NotApplicable, and Always
            ' otherwise. For example, a site default of AllDay gives Always here, while the door
            ' and elevator pickers get AllDay. BEST always starts at NotApplicable.
            EPlexDoorGroupAccessLevelOptions.SelectedValue = If(CType(Me.DataContext, SiteViewModel).Site.DefaultTimeZone = TimeZone.NotApplicable, TimeZone.NotApplicable, TimeZone.Always)
            BestDoorGroupAccessLevelOptions.SelectedValue = TimeZone.NotApplicable
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds the detail grid filters for the basic view whose group grid is passed in. Each
    ''' branch clears the detail grid, adds the parent filter (ACU, door group, BEST door group or
    ''' bank) when a real object is chosen, then adds the Group.ID filter. Any other grid does
    ''' nothing.
    ''' </summary>
    Private Sub ResetFilters(ByVal sender As Object)
        Dim grid As RadGridView = CType(sender, RadGridView)
        If Object.Equals(grid, BasicViewGroups) OrElse Object.Equals(grid, BasicViewElevatorGroups) OrElse Object.Equals(grid, BasicViewEPlexGroups) OrElse Object.Equals(grid, BasicViewBestGroups) Then

            Dim vm = TryCast(DataContext, SiteViewModel)
            If vm IsNot Nothing AndAlso vm.Site IsNot Nothing Then
                Dim filter = New FilterDescriptor With {.Member = "Group.ID", .Operator = FilterOperator.IsEqualTo}
                ' With no selection, the Group.ID descriptor keeps no Value.
                If grid.SelectedItem IsNot Nothing Then
                    filter.Value = CType(grid.SelectedItem, Group).ID
                End If

                If Object.Equals(grid, BasicViewGroups) Then
                    BasicViewReaders.FilterDescriptors.Clear()

                    ' For example, with group G and ACU A selected, the reader grid ends with
                    ' Reader.Parent.ID = A and Group.ID = G. A ComboBoxItem in ACUOptions leaves
                    ' only the group filter.
                    If Not TypeOf (ACUOptions.SelectedItem) Is ComboBoxItem AndAlso ACUOptions.SelectedItem IsNot Nothing Then
                        'filter based on ACU on selection changed for ACU option
                        Dim filter2 = New FilterDescriptor With {.Member = "Reader.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(ACUOptions.SelectedItem, ACU).ID}
                        BasicViewReaders.FilterDescriptors.Add(filter2)
                    End If

                    BasicViewReaders.FilterDescriptors.Add(filter)
                ElseIf Object.Equals(grid, BasicViewEPlexGroups) Then
                    BasicViewEPlexDoors.FilterDescriptors.Clear()

                    'Filter out unselected items in EPlex GroupAccessLevelsGrid
                    If Not TypeOf (DoorGroupOptions.SelectedItem) Is ComboBoxItem AndAlso DoorGroupOptions.SelectedItem IsNot Nothing Then
                        Dim filter2 = New FilterDescriptor With {.Member = "EPlexDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(DoorGroupOptions.SelectedItem, DoorGroup).ID}
                        BasicViewEPlexDoors.FilterDescriptors.Add(filter2)
                    End If

                    BasicViewEPlexDoors.FilterDescriptors.Add(filter)

                ElseIf Object.Equals(grid, BasicViewBestGroups) Then
                    BasicViewBestDoors.FilterDescriptors.Clear()

                    'Filter out unselected items in Best GroupAccessLevelsGrid
                    If Not TypeOf (BestDoorGroupOptions.SelectedItem) Is ComboBoxItem AndAlso BestDoorGroupOptions.SelectedItem IsNot Nothing Then
                        Dim filter2 = New FilterDescriptor With {.Member = "BestDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(BestDoorGroupOptions.SelectedItem, BestDoorGroup).ID}
                        BasicViewBestDoors.FilterDescriptors.Add(filter2)
                    End If

                    BasicViewBestDoors.FilterDescriptors.Add(filter)

                Else
                    ' This branch is reached only for BasicViewElevatorGroups, the last of the
                    ' four grids accepted above.
                    BasicViewFloors.FilterDescriptors.Clear()
                    If Not TypeOf (BankOptions.SelectedItem) Is ComboBoxItem AndAlso BankOptions.SelectedItem IsNot Nothing Then
                        Dim filter2 = New FilterDescriptor With {.Operator = FilterOperator.IsEqualTo, .Member = "Floor.Parent.ID", .Value = CType(BankOptions.SelectedItem, Bank).ID}
                        BasicViewFloors.FilterDescriptors.Add(filter2)
                    End If
                    BasicViewFloors.FilterDescriptors.Add(filter)
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sets starting filters when one of the listed grids becomes visible, and does nothing when it
    ''' is hidden. The eight basic grids get Active = True. The door and elevator advanced grids get
    ''' Group.Active = True, and the door grid also gets the ACU filter. The matching basic pair's
    ''' detail filters are then rebuilt.
    ''' </summary>
    Private Sub AccessLevelsSetupControls_IsVisibleChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs)
        If e.NewValue = True Then   'only need to set the filter once (not a false visible occurance and reset)
            If Object.Equals(BasicViewGroups, sender) OrElse Object.Equals(BasicViewReaders, sender) OrElse Object.Equals(BasicViewElevatorGroups, sender) OrElse Object.Equals(BasicViewFloors, sender) OrElse Object.Equals(BasicViewEPlexGroups, sender) OrElse Object.Equals(BasicViewEPlexDoors, sender) OrElse Object.Equals(BasicViewBestGroups, sender) OrElse Object.Equals(BasicViewBestDoors, sender) OrElse Object.Equals(GroupAccessLevelsGrid, sender) OrElse Object.Equals(ElevatorGroupAccessLevelsGrid, sender) Then

                Dim filter = New FilterDescriptor
                If Not Object.Equals(GroupAccessLevelsGrid, sender) AndAlso Not Object.Equals(ElevatorGroupAccessLevelsGrid, sender) Then
                    filter.Member = "Active"
                    filter.Operator = FilterOperator.IsEqualTo
                    filter.Value = True
                Else
                    filter.Member = "Group.Active"
                    filter.Operator = FilterOperator.IsEqualTo
                    filter.Value = True
                End If
                ' sender is typed Object, so FilterDescriptors is resolved late-bound at run time
                ' against the grid.
                sender.FilterDescriptors.Clear()
                sender.FilterDescriptors.Add(filter)

                If Object.Equals(GroupAccessLevelsGrid, sender) AndAlso Not TypeOf (ACUOptions.SelectedItem) Is ComboBoxItem AndAlso ACUOptions.SelectedItem IsNot Nothing Then
                    'filter based on ACU on selection changed for ACU option
                    Dim filter2 = New FilterDescriptor With {.Member = "Reader.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(ACUOptions.SelectedItem, ACU).ID}
                    GroupAccessLevelsGrid.FilterDescriptors.Add(filter2)
                End If


            End If

            ' ResetFilters clears the detail grid again. When the sender is the reader grid, its
            ' Active filter is replaced by the ACU and group filters, so only the group-list
            ' sender keeps Active = True.
            If (Object.Equals(BasicViewGroups, sender) OrElse Object.Equals(BasicViewReaders, sender)) Then
                ResetFilters(BasicViewGroups)
            ElseIf (Object.Equals(BasicViewEPlexGroups, sender) OrElse Object.Equals(BasicViewEPlexDoors, sender)) Then
                ResetFilters(BasicViewEPlexGroups)
            ElseIf (Object.Equals(BasicViewBestGroups, sender) OrElse Object.Equals(BasicViewBestDoors, sender)) Then
                ResetFilters(BasicViewBestGroups)
            ElseIf (Object.Equals(BasicViewElevatorGroups, sender) OrElse Object.Equals(BasicViewFloors, sender)) Then
                ResetFilters(BasicViewElevatorGroups)
            ElseIf (Object.Equals(GroupAccessLevelsGrid, sender) OrElse Object.Equals(ElevatorGroupAccessLevelsGrid, sender)) Then
            End If

        End If

    End Sub

    ''' <summary>
    ''' The group comes from the DataContext of the clicked element, which is the row's bound Group.
    ''' The list is cleared first so it stays empty when CopyGroupAccessSettings returns early.
    ''' </summary>
    Private Sub gal_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)

        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(grp, GroupAccessLevelsType.Door)

    End Sub

    ''' <summary>
    ''' Elevator copy, following the same steps as the door copy.
    ''' </summary>
    Private Sub egal_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)

        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(grp, GroupAccessLevelsType.Elevator)
    End Sub

    ''' <summary>
    ''' E-Plex copy, following the same steps as the door copy.
    ''' </summary>
    Private Sub eplex_gal_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)

        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(grp, GroupAccessLevelsType.EPlex)
    End Sub

    ''' <summary>
    ''' BEST copy, following the same steps as the door copy.
    ''' </summary>
    Private Sub best_egal_copy_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)

        _copiedGroupAccessLevels.Clear()
        CopyGroupAccessSettings(grp, GroupAccessLevelsType.BEST)
    End Sub

    ''' <summary>
    ''' Replaces _copiedGroupAccessLevels with the rows of grp taken from the collection chosen by
    ''' the type argument, compared with the = operator defined for Group. It returns without
    ''' touching the list when there is no view model, site or group.
    ''' </summary>
    Private Sub CopyGroupAccessSettings(grp As Group, doorGroupAccessLevelsCopied As GroupAccessLevelsType)
        Dim vm = TryCast(DataContext, SiteViewModel)

        If vm Is Nothing OrElse vm.Site Is Nothing Then Return
        If grp Is Nothing Then Return

        Select Case doorGroupAccessLevelsCopied
            Case GroupAccessLevelsType.Door
                ' A new list is built rather than filling the old one. Each case yields items of
                ' one subclass only, and gal_paste_Click depends on that when it inspects the
                ' first item.
                _copiedGroupAccessLevels = New List(Of GroupAccessLevel)(From gal As GroupAccessLevel In vm.Site.DoorGroupAccessLevels _
                                                                         Where gal.Group = grp _
                                                                         Select gal)
            Case GroupAccessLevelsType.Elevator
                _copiedGroupAccessLevels = New List(Of GroupAccessLevel)(From gal As GroupAccessLevel In vm.Site.ElevatorGroupAccessLevels _
                                                                         Where gal.Group = grp _
                                                                         Select gal)
            Case GroupAccessLevelsType.EPlex
                _copiedGroupAccessLevels = New List(Of GroupAccessLevel)(From gal As GroupAccessLevel In vm.Site.EPlexGroupAccessLevels _
                                                                         Where gal.Group = grp _
                                                                         Select gal)
            Case GroupAccessLevelsType.BEST
                _copiedGroupAccessLevels = New List(Of GroupAccessLevel)(From gal As GroupAccessLevel In vm.Site.BestGroupAccessLevels _
                                                                         Where gal.Group = grp _
                                                                         Select gal)
            Case Else
                _copiedGroupAccessLevels = New List(Of GroupAccessLevel)
        End Select
    End Sub

    ''' <summary>
    ''' Assigns the first GroupAccessLevel in the list to all items in the list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub gal_paste_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        ' Pastes into the collection matching the copied rows' type, whichever tab the button sits
        ' on. For each of the target group's rows, the copied row with the same device ID supplies
        ' the TimeZone. For example, copying readers R1=T1 and R2=T2, then pasting onto a group
        ' with R1 and R3, sets R1 to T1 and leaves R3 unchanged.
        Dim grp As Group = CType(CType(sender, FrameworkElement).DataContext, Group)
        Dim vm = TryCast(DataContext, SiteViewModel)

        ' An empty copy, or no site, ends the paste before the target group is examined.
        If vm Is Nothing OrElse vm.Site Is Nothing OrElse _copiedGroupAccessLevels.Count <= 0 Then Exit Sub

        ' Left unassigned, this holds Door, the enum's zero value.
        Dim doorGroupAccessLevelsCopied As GroupAccessLevelsType


        ' Only the first copied item is inspected, since a single copy always fills the list from
        ' one collection.
        If TypeOf _copiedGroupAccessLevels(0) Is DoorGroupAccessLevel Then
            doorGroupAccessLevelsCopied = GroupAccessLevelsType.Door
        ElseIf TypeOf _copiedGroupAccessLevels(0) Is ElevatorGroupAccessLevel Then
            doorGroupAccessLevelsCopied = GroupAccessLevelsType.Elevator
        ElseIf TypeOf _copiedGroupAccessLevels(0) Is EPlexGroupAccessLevel Then
            doorGroupAccessLevelsCopied = GroupAccessLevelsType.EPlex
        ElseIf TypeOf _copiedGroupAccessLevels(0) Is BestGroupAccessLevel Then
            doorGroupAccessLevelsCopied = GroupAccessLevelsType.BEST
        End If

        ' The target group is checked only after the type is worked out. Clicking on a row without
        ' a Group changes nothing.
        If grp Is Nothing Then Return

        If doorGroupAccessLevelsCopied = GroupAccessLevelsType.Door Then

            Dim doorLevels As IEnumerable(Of GroupAccessLevel) = (From gal As GroupAccessLevel In vm.Site.DoorGroupAccessLevels _
                                                                  Where gal.Group = grp _
                                                                  Select gal)

            For Each gal As GroupAccessLevel In doorLevels
                'Find the door group access level in the copied list with the same reader
                Dim readerid As Guid = (CType(gal, DoorGroupAccessLevel)).Reader.ID
                ' Object.Equals on the boxed Guids compares their values. FirstOrDefault takes the
                ' first match, or Nothing when the source group has no row for that reader.
                Dim srcGAL = _copiedGroupAccessLevels.FirstOrDefault(Function(g) Object.Equals(CType(g, DoorGroupAccessLevel).Reader.ID, readerid))


                If srcGAL IsNot Nothing Then
                    gal.TimeZone = srcGAL.TimeZone
                End If
            Next

        ElseIf doorGroupAccessLevelsCopied = GroupAccessLevelsType.Elevator Then
            ' The elevator branch matches rows by Floor.ID.
            Dim doorLevels As IEnumerable(Of GroupAccessLevel) = (From gal As GroupAccessLevel In vm.Site.ElevatorGroupAccessLevels _
                                                                  Where gal.Group = grp _
                                                                  Select gal)

            For Each gal As GroupAccessLevel In doorLevels
                'Find the elevator group access level in the copied list with the same floor
                Dim floorid As Guid = (CType(gal, ElevatorGroupAccessLevel)).Floor.ID
                Dim srcGAL = _copiedGroupAccessLevels.FirstOrDefault(Function(g) Object.Equals(CType(g, ElevatorGroupAccessLevel).Floor.ID, floorid))


                If srcGAL IsNot Nothing Then
                    gal.TimeZone = srcGAL.TimeZone
                End If
            Next
        ElseIf doorGroupAccessLevelsCopied = GroupAccessLevelsType.EPlex Then
            ' The E-Plex branch matches rows by EPlexDoor.ID.
            Dim doorLevels As IEnumerable(Of GroupAccessLevel) = (From gal As GroupAccessLevel In vm.Site.EPlexGroupAccessLevels _
                                                                  Where gal.Group = grp _
                                                                  Select gal)

            For Each gal As GroupAccessLevel In doorLevels
                'Find the door group access level in the copied list with the same EPlexdoor
                Dim eplexdoorid As Guid = (CType(gal, EPlexGroupAccessLevel)).EPlexDoor.ID
                Dim srcGAL = _copiedGroupAccessLevels.FirstOrDefault(Function(g) Object.Equals(CType(g, EPlexGroupAccessLevel).EPlexDoor.ID, eplexdoorid))


                If srcGAL IsNot Nothing Then
                    gal.TimeZone = srcGAL.TimeZone
                End If
            Next

        ElseIf doorGroupAccessLevelsCopied = GroupAccessLevelsType.BEST Then
            ' The BEST branch matches rows by BestDoor.ID.
            Dim doorLevels As IEnumerable(Of GroupAccessLevel) = (From gal As GroupAccessLevel In vm.Site.BestGroupAccessLevels _
                                                                  Where gal.Group = grp _
                                                                  Select gal)

            For Each gal As GroupAccessLevel In doorLevels
                'Find the door group access level in the copied list with the same BEST door
                Dim bestDoorid As Guid = (CType(gal, BestGroupAccessLevel)).BestDoor.ID
                Dim srcGAL = _copiedGroupAccessLevels.FirstOrDefault(Function(g) Object.Equals(CType(g, BestGroupAccessLevel).BestDoor.ID, bestDoorid))


                If srcGAL IsNot Nothing Then
                    gal.TimeZone = srcGAL.TimeZone
                End If
            Next
        End If

    End Sub

#Region "IAuroraSetupControl"

    ''' <summary>
    ''' Wraps the site in a new SiteViewModel, which raises DataContextChanged and resets the tab
    ''' state. It then selects the site in SitesListing, whose selection change drives the page
    ''' manager and SetDefaultSelectedGroup when that handler is attached.
    ''' </summary>
    Friend Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(site)
        'Assign the Site to the SelectedTreeNode
        SitesListing.SelectedItem = site
    End Sub

    ''' <summary>
    ''' The page manager handles the change first. SetDefaultSelectedGroup then reads the current
    ''' DataContext to set defaults.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        _pageManager.SitesListing_SelectionChanged(sender, e)
        SetDefaultSelectedGroup()

    End Sub

    ''' <summary>
    ''' Navigation proceeds only when the database is reachable and ConfirmExit returns True.
    ''' AndAlso skips ConfirmExit entirely when the connection is down, so navigation is cancelled
    ''' without a prompt. Once allowed, the handler detaches itself until the next Loaded adds it
    ''' back.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As System.Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            'the entity collections weren't modified, unsubscribe to the event (confirmation can be skipped)
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            'cancel navigation if the connection was lost or the confirmation returned false
            e.Cancel = True
        End If
    End Sub

#End Region

#Region "Filter events"

    ''' <summary>
    ''' Accepts only AllDay and NotApplicable. Every other time zone is rejected.
    ''' </summary>
    Private Sub SpecialTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.AllDay OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' The complement of the special list, minus schedule types. It rejects AllDay, NotApplicable
    ''' and Always, and any time zone whose Type is Unlock or Secure, and accepts the rest.
    ''' </summary>
    Private Sub FilteredTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)

        If (CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.AllDay OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.Always) OrElse _
           CType(e.Item, TimeZoneSettingsBySite).TimeZone.Type = ScheduleTypes.Unlock Or _
           CType(e.Item, TimeZoneSettingsBySite).TimeZone.Type = ScheduleTypes.Secure Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    ''' <summary>
    ''' The E-Plex special list accepts NotApplicable and Always.
    ''' </summary>
    Private Sub EPlexSpecialTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable OrElse CType(e.Item, TimeZoneSettingsBySite).TimeZone.Equals(TimeZone.Always) Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub


    ''' <summary>
    ''' Accepts a time zone only when a real DoorGroup is selected, one of its Schedules uses that
    ''' time zone, and it is not Always. With a ComboBoxItem or nothing selected, the list is empty.
    ''' DoorGroupOptions_SelectionChanged refreshes the view so this runs again.
    ''' </summary>
    Private Sub EPlexFilteredTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        If TypeOf DoorGroupOptions.SelectedItem Is DoorGroup AndAlso CType(DoorGroupOptions.SelectedItem, DoorGroup).Schedules.FirstOrDefault(Function(x) x.TimeZone.Equals(CType(e.Item, TimeZoneSettingsBySite).TimeZone)) IsNot Nothing AndAlso Not CType(e.Item, TimeZoneSettingsBySite).TimeZone.Equals(TimeZone.Always) Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' The BEST special list holds NotApplicable alone.
    ''' </summary>
    Private Sub BestSpecialTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        If CType(e.Item, TimeZoneSettingsBySite).TimeZone = TimeZone.NotApplicable Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Same rule as the E-Plex filter, but against the selected BestDoorGroup's Schedules. With no
    ''' BestDoorGroup selected, as when the combo index is -1, every time zone is rejected.
    ''' </summary>
    Private Sub BestFilteredTimeZonesCVS_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
        Dim BestDoorGroup As BestDoorGroup = TryCast(BestDoorGroupOptions.SelectedItem, BestDoorGroup)

        If Not CType(e.Item, TimeZoneSettingsBySite).TimeZone.Equals(TimeZone.Always) AndAlso BestDoorGroup IsNot Nothing AndAlso BestDoorGroup.Schedules.FirstOrDefault(Function(x) x.TimeZone.Equals(CType(e.Item, TimeZoneSettingsBySite).TimeZone)) IsNot Nothing Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Door-tab counterpart of BankOptions_SelectionChanged. The reader grid is filtered by group,
    ''' the advanced grid by Group.Active, and both by Reader.Parent.ID when a real ACU is chosen.
    ''' Unlike the bank handler, it leaves _copiedGroupAccessLevels intact.
    ''' </summary>
    Private Sub ACUOptions_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        'filter based on ACU on selection changed for ACU option
        If BasicViewReaders IsNot Nothing Then

            Dim filter = New FilterDescriptor With {.Member = "Group.ID", .Operator = FilterOperator.IsEqualTo}
            If BasicViewGroups.SelectedItem IsNot Nothing Then
                filter.Value = CType(BasicViewGroups.SelectedItem, Group).ID
            End If

            Dim filteractive = New FilterDescriptor With {.Member = "Group.Active", .Operator = FilterOperator.IsEqualTo, .Value = True}
            GroupAccessLevelsGrid.FilterDescriptors.Clear()
            BasicViewReaders.FilterDescriptors.Clear()
            BasicViewReaders.FilterDescriptors.Add(filter)
            GroupAccessLevelsGrid.FilterDescriptors.Add(filteractive)

            If Not TypeOf (ACUOptions.SelectedItem) Is ComboBoxItem AndAlso ACUOptions.SelectedItem IsNot Nothing Then
                Dim filter2 = New FilterDescriptor With {.Member = "Reader.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(ACUOptions.SelectedItem, ACU).ID}
                BasicViewReaders.FilterDescriptors.Add(filter2)
                Dim filter3 = New FilterDescriptor With {.Member = "Reader.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(ACUOptions.SelectedItem, ACU).ID}
                GroupAccessLevelsGrid.FilterDescriptors.Add(filter3)
            End If

        End If
    End Sub

    ''' <summary>
    ''' Rebuilds E-Plex filters when the door group changes. The basic door grid gets Group.ID, and
    ''' the advanced grid gets Group.IsEPlex = True, since the member set at construction is
    ''' overwritten before use. A real DoorGroup then adds EPlexDoor.Parent.ID to both and refreshes
    ''' the E-Plex time zone view.
    ''' </summary>
    Private Sub DoorGroupOptions_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If BasicViewEPlexGroups IsNot Nothing Then
            Dim filter = New FilterDescriptor With {.Member = "Group.ID", .Operator = FilterOperator.IsEqualTo}
            If BasicViewEPlexGroups.SelectedItem IsNot Nothing Then
                filter.Value = CType(BasicViewEPlexGroups.SelectedItem, Group).ID
            End If
            Dim filterActive = New FilterDescriptor With {.Member = "Group.Active"}
            filterActive.Member = "Group.IsEPlex"
            filterActive.Operator = FilterOperator.IsEqualTo
            filterActive.Value = True
            BasicViewEPlexDoors.FilterDescriptors.Clear()
            BasicViewEPlexDoors.FilterDescriptors.Add(filter)
            EPlexGroupAccessLevelsGrid.FilterDescriptors.Clear()
            EPlexGroupAccessLevelsGrid.FilterDescriptors.Add(filterActive)
            If Not TypeOf (DoorGroupOptions.SelectedItem) Is ComboBoxItem AndAlso DoorGroupOptions.SelectedItem IsNot Nothing Then
                Dim filter2 = New FilterDescriptor With {.Member = "EPlexDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(DoorGroupOptions.SelectedItem, DoorGroup).ID}
                BasicViewEPlexDoors.FilterDescriptors.Add(filter2)
                Dim filter3 = New FilterDescriptor With {.Member = "EPlexDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(DoorGroupOptions.SelectedItem, DoorGroup).ID}
                EPlexGroupAccessLevelsGrid.FilterDescriptors.Add(filter3)

                ' The refresh runs only for a real DoorGroup. After switching to a ComboBoxItem,
                ' the time zone view keeps the last door group's list until something else
                ' refreshes it.
                Dim cvs As CollectionViewSource = CType(EPlexDoorGroupAccessLevelsSetupControl.FindResource("EPlexTimeZonesCVS"), CollectionViewSource)
                If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
                    cvs.View.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' BEST counterpart. The basic door grid gets Group.ID and the advanced grid Group.Active =
    ''' True. A real BestDoorGroup adds BestDoor.Parent.ID to both and refreshes the BEST time zone
    ''' view so BestFilteredTimeZonesCVS_Filter reruns.
    ''' </summary>
    Private Sub BestDoorGroupOptions_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        If BasicViewBestGroups IsNot Nothing Then
            Dim filter = New FilterDescriptor With {.Member = "Group.ID", .Operator = FilterOperator.IsEqualTo}
            If BasicViewBestGroups.SelectedItem IsNot Nothing Then
                filter.Value = CType(BasicViewBestGroups.SelectedItem, Group).ID
            End If

            Dim filterActive = New FilterDescriptor With {.Member = "Group.Active"}
            filterActive.Operator = FilterOperator.IsEqualTo
            filterActive.Value = True

            BasicViewBestDoors.FilterDescriptors.Clear()
            BasicViewBestDoors.FilterDescriptors.Add(filter)

            BestGroupAccessLevelsGrid.FilterDescriptors.Clear()
            BestGroupAccessLevelsGrid.FilterDescriptors.Add(filterActive)

            If Not TypeOf (BestDoorGroupOptions.SelectedItem) Is ComboBoxItem AndAlso BestDoorGroupOptions.SelectedItem IsNot Nothing Then
                Dim filter2 = New FilterDescriptor With {.Member = "BestDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(BestDoorGroupOptions.SelectedItem, BestDoorGroup).ID}
                BasicViewBestDoors.FilterDescriptors.Add(filter2)
                Dim filter3 = New FilterDescriptor With {.Member = "BestDoor.Parent.ID", .Operator = FilterOperator.IsEqualTo, .Value = CType(BestDoorGroupOptions.SelectedItem, BestDoorGroup).ID}
                BestGroupAccessLevelsGrid.FilterDescriptors.Add(filter3)

                Dim cvs As CollectionViewSource = CType(BestDoorGroupAccessLevelsSetupControl.FindResource("BestTimeZonesCVS"), CollectionViewSource)
                If cvs IsNot Nothing AndAlso cvs.View IsNot Nothing Then
                    cvs.View.Refresh()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Restores the shared group when the grid loads with a different one. The cast to Base is what
    ''' lets its &lt;&gt; operator compare them.
    ''' </summary>
    Private Sub BasicViewGroups_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BasicViewGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso CType(BasicViewGroups.SelectedItem, Base) <> _selectedGroup Then
            BasicViewGroups.SelectedItem = _selectedGroup
        End If
    End Sub
    ''' <summary>
    ''' The elevator grid re-applies the shared group unconditionally, like the door grid.
    ''' </summary>
    Private Sub BasicViewElevatorGroups_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BasicViewElevatorGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso CType(BasicViewElevatorGroups.SelectedItem, Base) <> _selectedGroup Then
            BasicViewElevatorGroups.SelectedItem = _selectedGroup
        End If
    End Sub
    ''' <summary>
    ''' The shared group is applied only if it is among ActiveEPlexGroups. A plain door group chosen
    ''' on another tab leaves the E-Plex selection unchanged.
    ''' </summary>
    Private Sub BasicViewEPlexGroups_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BasicViewEPlexGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso CType(BasicViewEPlexGroups.SelectedItem, Base) <> _selectedGroup Then

            Dim vm = TryCast(DataContext, SiteViewModel)
            If vm IsNot Nothing AndAlso vm.ActiveEPlexGroups.FirstOrDefault(Function(g) g = _selectedGroup) IsNot Nothing Then
                BasicViewEPlexGroups.SelectedItem = _selectedGroup
            End If

        End If
    End Sub
    ''' <summary>
    ''' The shared group is applied only if it is among ActiveGroups.
    ''' </summary>
    Private Sub BasicViewBestGroups_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BasicViewBestGroups.Loaded
        If _selectedGroup IsNot Nothing AndAlso CType(BasicViewBestGroups.SelectedItem, Base) <> _selectedGroup Then

            Dim vm = TryCast(DataContext, SiteViewModel)
            If vm IsNot Nothing AndAlso vm.ActiveGroups.FirstOrDefault(Function(g) g = _selectedGroup) IsNot Nothing Then
                BasicViewBestGroups.SelectedItem = _selectedGroup
            End If

        End If
    End Sub

    ''' <summary>
    ''' A Nothing selection is ignored, so the Nothing-then-same reselection in the Apply handlers,
    ''' or a cleared grid, keeps the last real group in _selectedGroup.
    ''' </summary>
    Private Sub BasicViewGroups_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewGroups.SelectionChanged
        If BasicViewGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = BasicViewGroups.SelectedItem
        End If
    End Sub
    ''' <summary>
    ''' Elevator group changes update the shared group, with Nothing ignored as in the door handler.
    ''' </summary>
    Private Sub BasicViewElevatorGroups_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewElevatorGroups.SelectionChanged
        If BasicViewElevatorGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = BasicViewElevatorGroups.SelectedItem
        End If
    End Sub
    ''' <summary>
    ''' E-Plex group changes also update the shared group, which the other tabs then pick up on
    ''' load.
    ''' </summary>
    Private Sub BasicViewEPlexGroups_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewEPlexGroups.SelectionChanged
        If BasicViewEPlexGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = BasicViewEPlexGroups.SelectedItem
        End If
    End Sub
    ''' <summary>
    ''' BEST group changes update the shared group, with Nothing ignored the same way.
    ''' </summary>
    Private Sub BasicViewBestGroups_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles BasicViewBestGroups.SelectionChanged
        If BasicViewBestGroups.SelectedItem IsNot Nothing Then
            _selectedGroup = BasicViewBestGroups.SelectedItem
        End If
    End Sub

End Class
