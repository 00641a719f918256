' Presents a hardware setup page where a tab control pairs each hardware listing (controller
' units, elevator banks, video devices, intrusion units, door groups) with a details area bound to
' the selected item. Every route to an item goes through ShowHardware: grid double-clicks, the
' site view model's HardwareAdded event, door group changes and ShowPanel. ShowHardware picks the
' tab and the listing item, and the listings' SelectionChanged handlers then fill the details
' area. Before a tab or listing selection moves away from what is being edited, the handlers check
' DatabaseState.CanConnect and ConfirmExit, and put the old selection back if either fails.
' _previousTabIndex holds the last accepted tab so that a refused change can be rolled back.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.DAL

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Raised whenever the selected tab index is zero or less, which includes -1 when no tab is
    ''' selected.
    ''' </summary>
    Public Event SearchDisplayed As SearchDisplayedEventHandler
    ''' <summary>
    ''' Raised whenever a tab after the first is selected. It is always the counterpart of
    ''' SearchDisplayed.
    ''' </summary>
    Public Event DetailsDisplayed As DetailsDisplayedEventHandler


    ''' <summary>
    ''' Runs on every Loaded. Permission bindings are refreshed before anything else so that
    ''' visibility matches the current permissions. It then raises whichever display event fits the
    ''' tab already selected, so listeners agree with the restored tab.
    ''' </summary>
    Private Sub HardwareSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()

        ' Page navigation is routed through NavigationService_Navigating, so leaving the page can
        ' be checked like a tab change.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        AddHardware.Focus()
        If PanelTabs.SelectedIndex <= 0 Then
            RaiseEvent SearchDisplayed()
        Else
            RaiseEvent DetailsDisplayed()
        End If

        ' A door group change reported by BestDoorGroupSetup is shown through ShowHardware, which
        ' selects the BestDoorGroup tab and listing item for the new group.
        AddHandler BestDoorGroupSetup.DoorGroupChanged, AddressOf DoorGroupChanged
    End Sub
    ''' <summary>
    ''' Raised by PanelTabs but reads the page's own DataContext, and only acts when that context is
    ''' a SiteViewModel. New hardware created by the view model is then routed to NewHardwareAdded
    ''' and displayed.
    ''' </summary>
    Private Sub HardwareSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PanelTabs.DataContextChanged
        If DataContext IsNot Nothing AndAlso TypeOf DataContext Is SiteViewModel Then 'Don't understand why it'll be a Type for some panels and SiteviewModel for others, but it works asis.
            AddHandler CType(DataContext, SiteViewModel).HardwareAdded, AddressOf NewHardwareAdded
            ' Gives the view model a callback to the parameterless ConfirmExit, so it can ask the
            ' user before adding hardware while edits are open.
            CType(DataContext, SiteViewModel).SetConfirmExitBeforeAddingNewHardware(Function() ConfirmExit())
        End If
    End Sub
    Private Sub DoorGroupChanged(sender As Object, e As BESTDoorGroupChangedEventArgs)
        ShowHardware(e.NewDoorGroup)
    End Sub

    ''' <summary>
    ''' Forces permission-driven bindings to re-read their sources. Bindings that may be absent are
    ''' null-checked first; the DeletePanelColumn, AddBankButton, DeleteBankColumn and
    ''' DeleteVideoDeviceColumn bindings are called without a check and so must exist.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        If WindowContent.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            WindowContent.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If
        DeletePanelColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        If BanksSection.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            BanksSection.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If
        'Binding must be updated for the elements in the banks grid or
        'the rows in the grid will get messed up when this permission changes
        'due to confirmation dialogs that open up.
        Dim bankItems As IEnumerable = TryCast(Banks.ItemsSource, IEnumerable)
        ' TryCast yields Nothing when ItemsSource is unset or not enumerable, and the per-row
        ' refresh is then skipped.
        If bankItems IsNot Nothing Then
            For Each bank As Object In bankItems
                ' ContainerFromItem returns Nothing for banks whose rows have not been generated,
                ' so only realised rows get their IsEnabled binding refreshed.
                Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(Banks.ItemContainerGenerator.ContainerFromItem(bank), Telerik.Windows.Controls.GridView.GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        AddBankButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
        DeleteBankColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        If VideoDevicesSection.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            VideoDevicesSection.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If

        DeleteVideoDeviceColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

        If ACUPanelSetupTab.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            ACUPanelSetupTab.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If
        If DoorsSetupTab.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            DoorsSetupTab.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If
        If AuxOutputsSetupTab.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            AuxOutputsSetupTab.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If
        If InputsSetupTab.GetBindingExpression(IsVisibleProperty) IsNot Nothing Then
            InputsSetupTab.GetBindingExpression(IsVisibleProperty).UpdateTarget()
        End If

        ' These two tabs bind Visibility rather than IsVisible, so the other property's expression
        ' is refreshed here.
        If IntrusionTab.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
            IntrusionTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
        End If
        If VideoDeviceTab.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
            VideoDeviceTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
        End If
    End Sub

    ''' <summary>
    ''' SelectionChanged bubbles up from the nested listings and DoorGroupTabs, so only events
    ''' raised by PanelTabs itself are processed. Example: with tab 1 accepted and tab 3 clicked,
    ''' tab 1's ConfirmExit runs. If it returns False, SelectedIndex is set back to 1, which raises
    ''' this handler again. Because the index then equals _previousTabIndex, the second pass does
    ''' nothing.
    ''' </summary>
    Private Sub PanelTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Using New WaitCursor()
            If Object.Equals(e.OriginalSource, PanelTabs) Then
                PanelTabs.Focus()
                If PanelTabs.SelectedIndex <> _previousTabIndex Then
                    Dim co As TabItem = Nothing
                    ' The bounds check covers -1 and indexes past the tab count. In those cases co
                    ' stays Nothing and no confirmation is asked, so only the database check can
                    ' refuse the change.
                    If _previousTabIndex >= 0 AndAlso _previousTabIndex < PanelTabs.Items.Count Then
                        co = CType(PanelTabs.Items(_previousTabIndex), TabItem)
                    End If
                    ' With no database connection every tab change is refused, whether or not
                    ' there are edits.
                    If Not (DatabaseState.CanConnect) OrElse (co IsNot Nothing AndAlso ConfirmExit(co.Name) = False) Then
                        PanelTabs.SelectedIndex = _previousTabIndex
                    Else
                        'Bug 731:
                        '   "get propety" the item some how messes with the IsVisibleProperty of the tabitem??
                        If (co IsNot Nothing) AndAlso (co.GetBindingExpression(IsVisibleProperty) IsNot Nothing) Then
                            co.GetBindingExpression(IsVisibleProperty).UpdateTarget()
                        End If
                        ' The index is recorded only after the change is accepted, so a refused
                        ' change rolls back to the last accepted tab.
                        _previousTabIndex = PanelTabs.SelectedIndex

                        If PanelTabs.SelectedIndex <= 0 Then
                            RaiseEvent SearchDisplayed()
                        Else
                            RaiseEvent DetailsDisplayed()
                        End If
                    End If
                End If
                ' Marked handled, even for a refused change, so the tab selection event goes no
                ' further up the tree.
                e.Handled = True
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Handles double-clicks on all four grids. The element under the mouse inherits its row's item
    ''' as DataContext; headers and empty space yield other contexts, which fail the Base test and
    ''' are ignored.
    ''' </summary>
    Private Sub RadGridView_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles AllPanelsGrid.MouseDoubleClick, AllVideoDevicesGrid.MouseDoubleClick, AllDoorGroupsGrid.MouseDoubleClick, BestDoorGroupsGrid.MouseDoubleClick
        Using New WaitCursor()
            Dim ele As FrameworkElement = DirectCast(e.OriginalSource, FrameworkElement)
            If TypeOf ele.DataContext Is Base Then
                ShowHardware(ele.DataContext)
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Target of the site view model's HardwareAdded event, so newly created hardware is opened
    ''' straight away.
    ''' </summary>
    Private Sub NewHardwareAdded(newHardware As Object)
        ShowHardware(newHardware)
    End Sub

    Friend Sub ShowPanel(selectedPanel As Panel)
        ShowHardware(selectedPanel)
    End Sub

    ''' <summary>
    ''' Dispatches on the exact runtime type, so a subclass of a listed type matches no case and
    ''' gets the ArgumentException. A Nothing argument fails at GetType. Each case first selects the
    ''' outer tab and then the item in that tab's listing. The listing's SelectionChanged handler
    ''' then binds the details area.
    ''' </summary>
    Friend Sub ShowHardware(selectedHardware As Object)
        Using New WaitCursor()
            Select Case selectedHardware.GetType
                Case GetType(ACU)
                    ' The ACU's LoadAll is called before the ACUViewModel is built around it.
                    DirectCast(selectedHardware, ACU).LoadAll()
                    Dim ACUs_Tab As TabItem = DirectCast(PanelTabs.FindName("ACUsTab"), TabItem)
                    PanelTabs.SelectedItem = ACUs_Tab
                    ' Setting the listing selection can already build an ACUViewModel in
                    ' PanelListing_SelectionChanged. The next line replaces it with one for the
                    ' given ACU either way.
                    PanelListing.SelectedItem = selectedHardware
                    UnitDetailsContent.DataContext = New ACUViewModel(DirectCast(selectedHardware, ACU), CType(DataContext, SiteViewModel))
                Case GetType(ECU)
                    Dim ECUs_Tab As TabItem = DirectCast(PanelTabs.FindName("ElevatorsTab"), TabItem)
                    PanelTabs.SelectedItem = ECUs_Tab
                    ' An ECU is reached through its owning bank. The bank is selected and bound to
                    ' bankSetup, and bankSetup is then told which panel to show.
                    ElevatorBankListing.SelectedItem = CType(selectedHardware, ECU).Bank
                    bankSetup.DataContext = CType(selectedHardware, ECU).Bank
                    bankSetup.ShowPanel(CType(selectedHardware, Panel))

                ' Only the listing selection is set here. Binding bankSetup is left to
                ' ElevatorBankListing_SelectionChanged.
                Case GetType(Bank)
                    Dim ECUs_Tab As TabItem = DirectCast(PanelTabs.FindName("ElevatorsTab"), TabItem)
                    PanelTabs.SelectedItem = ECUs_Tab
                    ElevatorBankListing.SelectedItem = CType(selectedHardware, Bank)
                Case GetType(VideoDevice)
                    Dim VideoDeviceTab As TabItem = DirectCast(PanelTabs.FindName("VideoDeviceTab"), TabItem)
                    PanelTabs.SelectedItem = VideoDeviceTab
                    VideoDeviceListing.SelectedItem = selectedHardware
                    VideoDeviceDetailsContent.DataContext = selectedHardware
                Case GetType(ICU)
                    Dim IntrusionTab As TabItem = DirectCast(PanelTabs.FindName("IntrusionTab"), TabItem)
                    PanelTabs.SelectedItem = IntrusionTab
                    IntrusionListing.SelectedItem = selectedHardware
                    IntrusionSetupControl.DataContext = selectedHardware
                ' Door groups sit one level deeper: the outer AllDoorGroupsTab is selected first,
                ' then the matching tab inside DoorGroupTabs.
                Case GetType(DoorGroup)
                    Dim DoorGroups_Tab As TabItem = DirectCast(PanelTabs.FindName("AllDoorGroupsTab"), TabItem)
                    PanelTabs.SelectedItem = DoorGroups_Tab
                    Dim EPlexDoorGroup_Tab As TabItem = DirectCast(PanelTabs.FindName("EPlexDoorGroupTab"), TabItem)
                    DoorGroupTabs.SelectedItem = EPlexDoorGroup_Tab
                    DoorGroupListing.SelectedItem = DirectCast(selectedHardware, DoorGroup)
                Case GetType(EPlexDoor)
                    Dim DoorGroups_Tab As TabItem = DirectCast(PanelTabs.FindName("AllDoorGroupsTab"), TabItem)
                    PanelTabs.SelectedItem = DoorGroups_Tab
                    Dim EPlexDeviceTab As TabItem = DirectCast(PanelTabs.FindName("EPlexDoorGroupTab"), TabItem)
                    DoorGroupTabs.SelectedItem = EPlexDeviceTab
                    ' A door is shown by selecting its Parent group in the listing, which binds
                    ' the group details, and then the door itself in EPlexListBox.
                    DoorGroupListing.SelectedItem = DirectCast(selectedHardware, EPlexDoor).Parent
                    DoorGroupSetup.EPlexListBox.SelectedItem = selectedHardware
                Case GetType(BestDoorGroup)
                    Dim DoorGroups_Tab As TabItem = DirectCast(PanelTabs.FindName("AllDoorGroupsTab"), TabItem)
                    PanelTabs.SelectedItem = DoorGroups_Tab
                    Dim BestDoorGroup_Tab As TabItem = DirectCast(PanelTabs.FindName("BestDoorGroupTab"), TabItem)
                    DoorGroupTabs.SelectedItem = BestDoorGroup_Tab
                    BestDoorGroupListing.SelectedItem = DirectCast(selectedHardware, BestDoorGroup)
                    ' After its listing item is selected, the BestDoorGroup setup control is
                    ' refreshed.
                    BestDoorGroupSetup.RefreshElement()
                Case Else
                    Throw New ArgumentException("Invalid object type.", "selectedHardware")
            End Select
        End Using
    End Sub

    ''' <summary>
    ''' Keeps the ACU details in step with the listing. Example: with ACU A shown and B picked, if
    ''' there is no database connection or ConfirmExit("ACUsTab") returns False, the selection goes
    ''' back to A. The re-raised event then finds A on both sides and changes nothing. Otherwise a
    ''' new ACUViewModel for B is bound. Before the page is loaded the details are simply cleared.
    ''' </summary>
    Private Sub PanelListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PanelListing.SelectionChanged
        Using New WaitCursor()
            If Me.IsLoaded Then
                If Object.Equals(e.OriginalSource, PanelListing) Then
                    If PanelListing.SelectedItem IsNot Nothing Then
                        ' With no details, or details that are not an ACUViewModel, the new view
                        ' model is built without asking for confirmation. The selected item must
                        ' be an ACU, or the CType fails.
                        If UnitDetailsContent.DataContext Is Nothing OrElse
                            TryCast(Me.UnitDetailsContent.DataContext, ACUViewModel) Is Nothing Then
                            UnitDetailsContent.DataContext = New ACUViewModel(CType(PanelListing.SelectedItem, ACU), CType(DataContext, SiteViewModel))
                        Else
                            ' Compares through Base, so whether A and B count as different depends
                            ' on Base's <> operator.
                            If CType(PanelListing.SelectedItem, Base) <> CType(UnitDetailsContent.DataContext, ACUViewModel).ACU AndAlso
                                (Not (DatabaseState.CanConnect) OrElse ConfirmExit("ACUsTab") = False) Then
                                PanelListing.SelectedItem = CType(UnitDetailsContent.DataContext, ACUViewModel).ACU
                            ElseIf CType(UnitDetailsContent.DataContext, ACUViewModel).ACU <> CType(PanelListing.SelectedItem, Base) Then
                                UnitDetailsContent.DataContext = New ACUViewModel(CType(PanelListing.SelectedItem, ACU), CType(DataContext, SiteViewModel))
                            End If
                        End If
                    Else
                        ' Clearing the listing selection clears the details as well.
                        UnitDetailsContent.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            Else
                UnitDetailsContent.DataContext = Nothing
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Follows the same pattern as the ACU listing, but the selected door group itself becomes the
    ''' details DataContext, with no view model. The first selection into empty details is accepted
    ''' without confirmation and returns early.
    ''' </summary>
    Private Sub DoorGroupListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DoorGroupListing.SelectionChanged
        Using New WaitCursor()
            If Me.IsLoaded Then
                If Object.Equals(e.OriginalSource, DoorGroupListing) Then
                    If DoorGroupListing.SelectedItem IsNot Nothing Then
                        If DoorGroup_Details.DataContext Is Nothing Then
                            DoorGroup_Details.DataContext = DoorGroupListing.SelectedItem
                            e.Handled = True
                            Exit Sub
                        End If
                        ' A refused change puts the listing back on the group still shown. The
                        ' re-raised event then sees equal values and leaves the details alone.
                        If DoorGroup_Details.DataContext <> DoorGroupListing.SelectedItem AndAlso
                            (Not (DatabaseState.CanConnect) OrElse ConfirmExit("DoorGroupTab") = False) Then
                            DoorGroupListing.SelectedItem = DoorGroup_Details.DataContext
                        ElseIf DoorGroup_Details.DataContext <> DoorGroupListing.SelectedItem Then
                            DoorGroup_Details.DataContext = DoorGroupListing.SelectedItem
                        End If
                    Else
                        DoorGroup_Details.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            Else
                Me.DoorGroup_Details.DataContext = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Follows the same pattern for BEST door groups, except that the wait cursor is shown only
    ''' once the page is loaded.
    ''' </summary>
    Private Sub BestDoorGroupListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles BestDoorGroupListing.SelectionChanged
        If Me.IsLoaded Then
            Using New WaitCursor()
                If Object.Equals(e.OriginalSource, BestDoorGroupListing) Then
                    If BestDoorGroupListing.SelectedItem IsNot Nothing Then
                        If BestDoorGroup_Details.DataContext Is Nothing Then
                            BestDoorGroup_Details.DataContext = BestDoorGroupListing.SelectedItem
                            e.Handled = True
                            Exit Sub
                        End If

                        If BestDoorGroup_Details.DataContext <> BestDoorGroupListing.SelectedItem AndAlso
                            (Not (DatabaseState.CanConnect) OrElse ConfirmExit("BestDoorGroupTab") = False) Then
                            BestDoorGroupListing.SelectedItem = BestDoorGroup_Details.DataContext
                        ElseIf BestDoorGroup_Details.DataContext <> BestDoorGroupListing.SelectedItem Then
                            BestDoorGroup_Details.DataContext = BestDoorGroupListing.SelectedItem
                        End If
                    Else
                        BestDoorGroup_Details.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            End Using
        Else
            BestDoorGroup_Details.DataContext = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Follows the same pattern for elevator banks against bankSetup. During ShowHardware for an
    ''' ECU, this handler binds the bank before ShowHardware sets it again and calls ShowPanel.
    ''' </summary>
    Private Sub ElevatorBankListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Using New WaitCursor()
            If Me.IsLoaded Then
                If Object.Equals(e.OriginalSource, ElevatorBankListing) Then
                    If ElevatorBankListing.SelectedItem IsNot Nothing Then
                        If bankSetup.DataContext Is Nothing Then
                            bankSetup.DataContext = ElevatorBankListing.SelectedItem
                            e.Handled = True
                            Exit Sub
                        End If

                        If bankSetup.DataContext <> ElevatorBankListing.SelectedItem AndAlso
                            (Not (DatabaseState.CanConnect) OrElse ConfirmExit("ElevatorsTab") = False) Then
                            ElevatorBankListing.SelectedItem = bankSetup.DataContext
                        ElseIf bankSetup.DataContext <> ElevatorBankListing.SelectedItem Then
                            bankSetup.DataContext = ElevatorBankListing.SelectedItem
                        End If
                    Else
                        bankSetup.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            Else
                bankSetup.DataContext = Nothing
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Follows the same pattern for video devices, with the selected device bound directly as the
    ''' details DataContext.
    ''' </summary>
    Private Sub VideoDeviceListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Using New WaitCursor()
            If Me.IsLoaded Then
                If Object.Equals(e.OriginalSource, VideoDeviceListing) Then
                    If VideoDeviceListing.SelectedItem IsNot Nothing Then
                        If VideoDeviceDetailsContent.DataContext Is Nothing Then
                            VideoDeviceDetailsContent.DataContext = VideoDeviceListing.SelectedItem
                            e.Handled = True
                            Exit Sub
                        End If

                        If VideoDeviceDetailsContent.DataContext <> VideoDeviceListing.SelectedItem AndAlso
                            (Not (DatabaseState.CanConnect) OrElse ConfirmExit("VideoDeviceTab") = False) Then
                            VideoDeviceListing.SelectedItem = VideoDeviceDetailsContent.DataContext
                        ElseIf VideoDeviceDetailsContent.DataContext <> VideoDeviceListing.SelectedItem Then
                            VideoDeviceDetailsContent.DataContext = VideoDeviceListing.SelectedItem
                        End If
                    Else
                        VideoDeviceDetailsContent.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            Else
                VideoDeviceDetailsContent.DataContext = Nothing
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Follows the same pattern for intrusion units, binding the selected unit to
    ''' IntrusionSetupControl.
    ''' </summary>
    Private Sub IntrusionListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles IntrusionListing.SelectionChanged
        Using New WaitCursor()
            If Me.IsLoaded Then
                If Object.Equals(e.OriginalSource, IntrusionListing) Then
                    If IntrusionListing.SelectedItem IsNot Nothing Then
                        If IntrusionSetupControl.DataContext Is Nothing Then
                            IntrusionSetupControl.DataContext = IntrusionListing.SelectedItem
                            e.Handled = True
                            Exit Sub
                        End If

                        If IntrusionSetupControl.DataContext <> IntrusionListing.SelectedItem AndAlso
                            (Not (DatabaseState.CanConnect) OrElse ConfirmExit("IntrusionTab") = False) Then
                            IntrusionListing.SelectedItem = IntrusionSetupControl.DataContext
                        ElseIf IntrusionSetupControl.DataContext <> IntrusionListing.SelectedItem Then
                            IntrusionSetupControl.DataContext = IntrusionListing.SelectedItem
                        End If
                    Else
                        IntrusionSetupControl.DataContext = Nothing
                    End If

                    e.Handled = True
                End If
            Else
                Me.IntrusionSetupControl.DataContext = Nothing
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Creates a bank only when the page context is a SiteViewModel and ConfirmExit allows leaving
    ''' the current edits.
    ''' </summary>
    Private Sub AddBankButton_Click(sender As Object, e As RoutedEventArgs) Handles AddBankButton.Click
        Dim siteVM As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If siteVM IsNot Nothing Then
            If ConfirmExit() Then
                ' Floor count used when the dialog below is not shown.
                Dim numberOfFloors As Integer = 16
                ' When AppSettings is present and this setting is on, a dialog asks for the floor
                ' count. For example, entering 24 leads to CreateBank(24). Cancelling exits
                ' without creating anything.
                If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.KONEVisible Then
                    Dim disp As New NewKoneBankViewModel()
                    Dim window As ValvivioDialogWindow = New ValvivioDialogWindow With {.DataContext = disp}
                    window.Title = CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("Bank", Nothing))
                    window.Style = CType(stylesDictionary("newBankStyle"), Style)
                    window.ShowDialog()
                    If Not disp.WasCancelled Then
                        numberOfFloors = disp.NumberOfFloors
                    Else
                        Exit Sub

                    End If
                End If
                ' The new bank goes straight into bankSetup without a listing selection, so
                ' ElevatorBankListing_SelectionChanged does not run for it.
                Dim newBank As Bank = siteVM.CreateBank(numberOfFloors)
                Me.bankSetup.DataContext = newBank
            End If
        End If
    End Sub

End Class
