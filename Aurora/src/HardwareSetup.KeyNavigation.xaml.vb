' Replaces much of the page's default keyboard handling with custom rules, all run from one
' PreviewKeyDown handler that branches on the exact type of e.OriginalSource, the key pressed and
' the Shift modifier. Arrow, Space and Enter keys on tab headers, expanders, combo boxes, buttons
' and grid delete buttons are turned into direct selection changes, drop-down toggles or Click
' events. Tab and Shift+Tab are handled by rebuilding, on every press, an ordered list of the
' controls on whichever PanelTabs or ACUSetupTab page is selected, found by name or by position in
' the visual tree. The code then finds the focused entry in that list and hands its neighbour to
' DelayedFocus, or focuses a tab header at either end. The selected indices are the only state
' consulted, and nothing is kept between key presses. Setting e.Handled after a move stops WPF's
' own focus traversal from moving focus a second time.
Imports System.Windows.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Data.Entity
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.ScheduleView
Imports Telerik.Windows
Imports Telerik.Windows.Data
Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls.Charting
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports StringHelper
Imports Telerik.Reporting.Drawing
Imports Valvivio.Enums
Imports System.Data.Entity.SqlServer

Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Because OriginalSource is typed Object, members such as Column, Parent, IsDropDownOpen and
    ''' isFocused are resolved by late binding at run time. Each type test uses GetType() =, so it
    ''' matches only that exact class and never a subclass. The blocks below are separate If
    ''' statements rather than one chain, so a single key press can pass through several of them
    ''' unless an earlier block returns.
    ''' </summary>
    Private Sub HardwareSetup_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' Enter or Space inside a grid cell is treated as pressing the delete button in the row
        ' that holds keyboard focus.
        If e.OriginalSource.GetType() = GetType(GridViewCell) Then
            If e.Key = Key.Return Or e.Key = Key.Space Then
                ' The cell's column reports the grid that owns it. Every button in that grid is
                ' gathered so the code can find the one in the focused cell.
                Dim radGrid As RadGridView = DirectCast(e.OriginalSource.Column.DataControl, RadGridView)
                Dim childButtons = radGrid.ChildrenOfType(Of Button)()
                For Each btn In childButtons
                    ' Only a button whose enclosing cell holds keyboard focus is acted on, so
                    ' buttons in other rows are left alone even though all of them are visited.
                    If btn.ParentOfType(Of GridViewCell).IsKeyboardFocusWithin Then
                        ' The button's DataContext is the row item. Its parent member, read by
                        ' late binding, is taken to be the ACUViewModel, which is then asked to
                        ' delete that row item. e.Handled is not set here, so the key goes on
                        ' through the checks below.
                        Dim vm As ACUViewModel = btn.DataContext.parent
                        vm.DeleteSelectedIORule(btn.DataContext)
                    End If
                Next
            End If
        End If

        ' The nested blocks each test both the source type and the specific key themselves. Only a
        ' TabItem or Expander source is acted on here.
        If ((e.Key = Key.Left) Or (e.Key = Key.Right)) Or Key.Up Or Key.Down Then
            ' On a tab header, Left and Up step back one tab and Right and Down step forward one
            ' tab. The ends do not wrap. For example, with four tabs and index 3 selected, Right
            ' gives 3 + 1 < 4, which is false, so nothing changes and the key is not marked
            ' handled.
            If e.OriginalSource.GetType() = GetType(TabItem) Then 'TABITEM'
                If e.Key = Key.Left Or e.Key = Key.Up Then
                    ' The header's Parent is read late-bound and used as the owning tab control.
                    ' Its selectedIndex and Items are accessed by name at run time.
                    Dim ownerTabs As Object = e.OriginalSource.Parent
                    ' At index 0 the test 0 - 1 > -1 fails, so Left or Up on the first tab does
                    ' nothing.
                    If (ownerTabs.selectedIndex - 1 > -1) Then
                        With ownerTabs
                            .SelectedIndex -= 1
                        End With
                        ' The key is marked handled only when the selection actually moved. At
                        ' either end, the framework's own handling still runs.
                        e.Handled = True
                    End If
                ElseIf e.Key = Key.Right Or e.Key = Key.Down Then
                    Dim ownerTabs As Object = e.OriginalSource.Parent
                    ' For example, with 5 items at index 3, 3 + 1 < 5 holds and the selection goes
                    ' to 4. At index 4 the test fails.
                    If ownerTabs.selectedindex + 1 < ownerTabs.Items.Count Then
                        With ownerTabs
                            .SelectedIndex += 1
                        End With
                        e.Handled = True
                    End If
                End If
            End If
            ' An Expander sits inside a ListBox item, and Up and Down move the ListBox selection
            ' instead of moving focus inside the expander.
            If e.OriginalSource.GetType() = GetType(Expander) Then
                If e.Key = Key.Down Then
                    ' The walk starts from the expander's visual parent and climbs with
                    ' GetVisualParent to the nearest ListBox above it. If no ListBox is found,
                    ' visualparent is Nothing.
                    Dim expanderParent As DependencyObject = Media.VisualTreeHelper.GetParent(e.OriginalSource)
                    Dim visualparent As ListBox = expanderParent.GetVisualParent(Of ListBox)()
                    ' The empty Then branch means that at the last item, where SelectedIndex + 1
                    ' equals Items.Count, nothing happens and the key is left unhandled.
                    If (visualparent.SelectedIndex + 1) >= visualparent.Items.Count Then
                    Else
                        With visualparent
                            .SelectedIndex += 1
                        End With
                        ' Handled only after the selection changed, so the expander itself does
                        ' not also react to the arrow.
                        e.Handled = True
                    End If
                ElseIf e.Key = Key.Up Then
                    Dim expanderParent As DependencyObject = Media.VisualTreeHelper.GetParent(e.OriginalSource)
                    Dim visualparent As ListBox = expanderParent.GetVisualParent(Of ListBox)()
                    ' At index 0 the Up key leaves the selection as it is and lets the key
                    ' through.
                    If (visualparent.SelectedIndex - 1) < 0 Then
                    Else
                        With visualparent
                            .SelectedIndex -= 1
                        End With
                        e.Handled = True
                    End If
                End If
            End If
        End If
        'combobox space bar
        If (e.OriginalSource.GetType() = GetType(ComboBox)) Or (e.OriginalSource.GetType() = GetType(RadComboBox)) Then
            ' Space flips the drop-down open or closed. Because both ComboBox and RadComboBox
            ' expose IsDropDownOpen, one late-bound line serves both types.
            If e.Key = Key.Space Then
                e.OriginalSource.IsDropDownOpen = Not e.OriginalSource.IsDropDownOpen
                e.Handled = True
            End If
        End If
        'combobox arrows
        If e.OriginalSource.GetType() = GetType(ComboBoxItem) Then
            If e.Key = Key.Space Then
                ' When focus is on an item inside an open drop-down, the owning ComboBox is
                ' recovered from the item container and then toggled or stepped.
                Dim cmbb As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                cmbb.IsDropDownOpen = Not cmbb.IsDropDownOpen
                e.Handled = True
            End If
            ' Up and Down on an item change SelectedIndex directly and are bounded like the tab
            ' logic: Up at index 0 and Down at the last index do nothing and stay unhandled.
            If e.Key = Key.Up Then
                Dim cmbb As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If (cmbb.SelectedIndex - 1) < 0 Then
                Else
                    With cmbb
                        .SelectedIndex -= 1
                    End With
                    e.Handled = True
                End If
            End If
            If e.Key = Key.Down Then
                Dim cmbb As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                ' For example, with 6 items at index 5, 5 + 1 < 6 is false, so the selection stays
                ' on the last entry.
                If (cmbb.SelectedIndex + 1) < (cmbb.Items.Count) Then
                    With cmbb
                        .SelectedIndex += 1
                    End With
                    e.Handled = True
                End If
            End If
        End If
        'End Combobox'
        'start button'
        If e.OriginalSource.GetType() = GetType(Button) Then
            ' Enter and Space on a plain Button raise its Click routed event directly. Because
            ' GetType() is compared exactly, other button-derived classes are not matched here.
            If (e.Key = Key.Return) Or (e.Key = Key.Space) Then
                Dim btn As Button = e.OriginalSource
                Dim args As New RoutedEventArgs(Button.ClickEvent, btn)
                btn.RaiseEvent(args)
                ' The key is marked handled as well, so the button does not click a second time.
                args.Handled = True
                e.Handled = True
            End If
        End If

        'end button'

        'start main tab control'

        If e.Key = Key.Tab Then
            ' Tab handling starts here. Every branch first requires that PanelTabs is not on index
            ' 2, which is handled by the final branch, and then picks the ACUSetupTab page by
            ' SelectedIndex. Page 0 is the panel settings form.
            If PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 0 Then
                Dim tabControls As New ObservableCollection(Of Object)
                Dim noSerialNo As New ObservableCollection(Of Object)
                Dim serialNoOnly As New ObservableCollection(Of Object)
                Dim tcpipChosen As New ObservableCollection(Of Object)
                ' Each control is found by name in AcuPanelSetup's name scope. FindName returns
                ' Nothing for a missing name, and DirectCast throws if the element found is of
                ' another type.
                Dim acuName As TextBox = DirectCast(AcuPanelSetup.FindName("NameTextBox"), TextBox)
                Dim serialNo As TextBox = DirectCast(AcuPanelSetup.FindName("SerialNumberTextBox"), TextBox)
                Dim acuPass As TextBox = DirectCast(AcuPanelSetup.FindName("PasswordTextBox"), TextBox)
                Dim status As ComboBox = DirectCast(AcuPanelSetup.FindName("ThePanelStatus"), ComboBox)
                Dim geo As ComboBox = DirectCast(AcuPanelSetup.FindName("GeoZoneComboBox"), ComboBox)
                Dim location As TextBox = DirectCast(AcuPanelSetup.FindName("LocationTextBox"), TextBox)
                Dim communication As ComboBox = DirectCast(AcuPanelSetup.FindName("CommunicationComboBox"), ComboBox)
                Dim baudRate As ComboBox = DirectCast(AcuPanelSetup.FindName("BaudComboBox"), ComboBox)
                Dim ipAddress As TextBox = DirectCast(AcuPanelSetup.FindName("IPTextBox"), TextBox)
                Dim reverse As ComboBox = DirectCast(AcuPanelSetup.FindName("ReverseComboBox"), ComboBox)
                Dim comPort As TextBox = DirectCast(AcuPanelSetup.FindName("ComPortTextBox"), TextBox)
                Dim commsServer As ComboBox = DirectCast(AcuPanelSetup.FindName("CommsServerComboBox"), ComboBox)
                Dim pingbtn As Button = DirectCast(AcuPanelSetup.FindName("PingPanel"), Button)
                Dim ClearMaster As Button = DirectCast(AcuPanelSetup.FindName("ClearMasterPanel"), Button)
                Dim TargetIPAddress As TextBox = DirectCast(AcuPanelSetup.FindName("TargetIPTextBox"), TextBox)
                Dim FailureComsIPAdd As TextBox = DirectCast(AcuPanelSetup.FindName("FailureComsIPTextBox"), TextBox)
                ' These seven fields start the tab order whatever communication mode is chosen.
                ' noSerialNo then becomes the full list once a mode-specific tail is appended.
                With noSerialNo
                    .Add(acuName)
                    .Add(serialNo)
                    .Add(acuPass)
                    .Add(status)
                    .Add(geo)
                    .Add(location)
                    .Add(communication)
                End With
                ' Three alternative tails follow, one per communication mode. comPort and
                ' commsServer appear in more than one tail because every mode shows them.
                With serialNoOnly
                    .Add(baudRate)
                    .Add(comPort)
                    .Add(commsServer)
                End With
                With tcpipChosen
                    .Add(comPort)
                    .Add(ipAddress)
                    .Add(commsServer)
                    .Add(pingbtn)
                End With
                With tabControls
                    .Add(comPort)
                    .Add(reverse)
                    .Add(ClearMaster)
                    .Add(TargetIPAddress)
                    .Add(FailureComsIPAdd)
                    .Add(commsServer)
                End With

                ' The communication combo's index picks which tail joins the list. For example,
                ' index 1 gives 7 + 4 = 11 entries, from name through ping button, while any other
                ' index, such as -1 with nothing selected, leaves only the seven common fields.
                Select Case communication.SelectedIndex
                    Case 0
                        For Each x In serialNoOnly
                            noSerialNo.Add(x)
                        Next
                    Case 1
                        For Each x In tcpipChosen
                            noSerialNo.Add(x)
                        Next
                    Case 2
                        For Each x In tabControls
                            noSerialNo.Add(x)
                        Next
                End Select

                ' The key here is always Tab, so the direction comes from the Shift bit in
                ' Keyboard.Modifiers, tested with a bitwise And.
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                    'wrote code for the tabcontrols working in reverse order'
                    If ACUPanelSetupTab.IsFocused = True Then
                        ' Shift+Tab on the panel setup tab header wraps to the last entry in the
                        ' list. For TCP/IP that is the ping button.
                        DelayedFocus(noSerialNo.Last)
                        e.Handled = True
                        Return
                    End If
                    ' The walk goes backward over the list and matches on IsFocused. Focus must
                    ' therefore sit on the control itself for it to be found, not inside one of
                    ' its parts.
                    For x = noSerialNo.Count - 1 To 0 Step -1
                        If noSerialNo(x).IsFocused = True Then
                            If (x - 1) > -1 Then
                                ' A visible previous field receives focus. When it is hidden, the
                                ' second tab header is focused instead.
                                If (noSerialNo(x - 1).visibility = Visibility.Visible) Then
                                    DelayedFocus(noSerialNo(x - 1))
                                    e.Handled = True
                                    Return
                                Else
                                    ACUSetupTab.Items(1).focus
                                    e.Handled = True
                                End If
                            End If
                            ' Reaching this point means the focused field was first in the list or
                            ' had a hidden predecessor. Focus goes to the first header of
                            ' ACUSetupTab and the search stops.
                            ACUSetupTab.Items(0).focus
                            e.Handled = True
                            Return
                        End If
                    Next
                ElseIf e.Key = Key.Tab Then
                    If ACUPanelSetupTab.IsFocused = True Then 'in this case, if tab is hit it should not immediately jump to the acu tab
                        DelayedFocus(acuName)
                        e.Handled = True
                        Return
                    Else
                        ' The walk goes forward over the same list. For example, in serial mode
                        ' the list has 10 entries; Tab on commsServer at index 9 fails 9 + 1 < 10
                        ' and drops to the first tab header.
                        For x = 0 To noSerialNo.Count - 1 'default tab forward'
                            If noSerialNo(x).IsFocused = True Then
                                If (x + 1 < noSerialNo.Count) Then
                                    ' Only a visible next field is focused directly. A hidden one
                                    ' sends focus to the second tab header instead.
                                    If (noSerialNo(x + 1).visibility = Visibility.Visible) Then
                                        DelayedFocus(noSerialNo(x + 1))
                                        e.Handled = True
                                        Return
                                    Else
                                        ACUSetupTab.Items(1).focus
                                        e.Handled = True
                                    End If
                                Else
                                End If
                                ' This is reached after the hidden-field case or at the end of the
                                ' list. In both cases focus returns to the first tab header and
                                ' the key is consumed.
                                ACUSetupTab.Items(0).focus
                                e.Handled = True
                                Return
                            End If
                        Next
                    End If
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 1 'DOORS TAB CONTROL

                'only want to send the entire tablist on the currently expanded section'
                Dim doorsSections As IEnumerable(Of Expander) = doorsSetup.ChildrenOfType(Of Expander)
                ' The first expander that is open or focused becomes the current section. If none
                ' is, currentSection stays Nothing and the key is left to the default navigation.
                Dim currentSection As Expander = Nothing
                For Each section As Expander In doorsSections
                    If section.IsExpanded OrElse section.IsFocused Then
                        currentSection = section
                        Exit For
                    End If
                Next

                ' With no open or focused section there is nothing to walk. The method returns
                ' with e.Handled still False, so WPF's own Tab traversal runs.
                If currentSection Is Nothing Then Return
                ' The chosen section is forced open, so its contents are shown while Tab moves
                ' through them.
                If Not currentSection.IsExpanded Then currentSection.IsExpanded = True

                ' The first TabControl inside the section decides which list is built.
                ' SelectedIndex 0 takes this branch, and 1 takes the one further down.
                Dim tabControls As TabControl = currentSection.FindChildByType(Of TabControl)
                Dim collectionofobjectstosend = New ObservableCollection(Of Object)
                ' A ListBoxItem as source also enters this branch whatever the inner tab index, so
                ' the door parameters list is used when focus is on a list entry.
                If tabControls.SelectedIndex = 0 Or e.OriginalSource.GetType() = GetType(ListBoxItem) Then
                    Dim tablist = New ObservableCollection(Of Object)
                    ' The parameter tab and the dual custody tab are looked up by name from the
                    ' inner tab control. The parameter fields are then found inside the parameter
                    ' tab.
                    Dim paramSection As TabItem = tabControls.FindName("DoorParametersSection")
                    Dim expanders As IEnumerable(Of Expander) = paramSection.ChildrenOfType(Of Expander)
                    Dim dualCusTab As TabItem = tabControls.FindName("DoorDualCustodyParameters")

                    Dim doorName As TextBox = paramSection.FindName("DoorNameTextBox")
                    Dim OpMode As ComboBox = paramSection.FindName("OperationModeComboBox")
                    Dim relayUnlockTime As ComboBox = paramSection.FindName("RelayUnlockTimeComboBox")
                    Dim forcedEntryOutput As ComboBox = paramSection.FindName("ForcedEntryOutputComboBox")
                    Dim accessibilityTimer As ComboBox = paramSection.FindName("AccessibilityTimerComboBox")
                    Dim doorHeldOpen As FrameworkElement = paramSection.FindName("DoorHeldOpenComboBox")
                    Dim accessibilityHeldUnlock As ComboBox = paramSection.FindName("AccessibilityDoorHeldComboBox")
                    Dim alarmHeldOpen As ComboBox = paramSection.FindName("AlarmHeldOpenComboBox")

                    'tab through the readers'
                    Dim readerGrid As RadGridView = DirectCast(doorsSetup.FindName("DoorReaderAssignmentGrid"), RadGridView)
                    ' Only grid cells present in the visual tree at this moment are collected, in
                    ' tree order. These are the reader grid cells that Tab may visit.
                    Dim cells As IEnumerable(Of GridViewCell) = readerGrid.ChildrenOfType(Of GridViewCell)

                    ' These anti-passback controls are read as Object, so their properties such as
                    ' SelectedValue and isenabled are late-bound below.
                    Dim antiPbMode As Object = doorsSetup.FindName("AntiPassbackModeComboBox")
                    Dim apBegGroup As Object = doorsSetup.FindName("apBegGroupComboBox")
                    Dim apEndGroup As Object = doorsSetup.FindName("apEndGroupComboBox")
                    Dim clearGroupRange As Object = doorsSetup.FindName("ClearGroupRange")
                    Dim apTimeValues As Object = doorsSetup.FindName("apTimeValuesComboBox")
                    Dim globexACcheck As Object = doorsSetup.FindName("GlobalExecAccessCheckBox")


                    ' The order built here is the forward tab order: section header, current inner
                    ' tab item, eight parameter fields, editable reader cells, then the
                    ' anti-passback controls, with time values last.
                    With collectionofobjectstosend
                        .Add(currentSection)
                        If tabControls.SelectedIndex = 0 Then
                            .Add(paramSection)
                        Else
                            .Add(dualCusTab)
                        End If

                        .Add(doorName)
                        .Add(OpMode)
                        .Add(relayUnlockTime)
                        .Add(forcedEntryOutput)
                        .Add(accessibilityTimer)
                        .Add(doorHeldOpen)
                        .Add(accessibilityHeldUnlock)
                        .Add(alarmHeldOpen)
                        For Each cell In cells
                            ' Cells in read-only columns are left out, so Tab never stops on a
                            ' cell that cannot be edited.
                            If Not DirectCast(cell.DataColumn, Telerik.Windows.Controls.GridViewColumn).IsReadOnly Then
                                .Add(cell)
                            End If
                        Next
                        .Add(antiPbMode)
                        .Add(apBegGroup)
                        .Add(apEndGroup)
                        .Add(clearGroupRange)
                        .Add(globexACcheck)
                        ' The time-values combo joins the order only while the anti-passback mode
                        ' is Timed. For any other mode, Tab skips from the global access check box
                        ' straight out of the list.
                        If antiPbMode.SelectedValue = AntiPassbackMode.Timed Then
                            .Add(apTimeValues)
                        End If
                    End With
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                        ' Shift+Tab on the Doors tab header moves focus to the current section's
                        ' header.
                        If DoorsSetupTab.IsFocused = True Then
                            currentSection.Focus()
                            e.Handled = True
                            Return
                        ElseIf tabControls.SelectedIndex = 0 Then
                            ' The list is reversed and filtered to enabled entries. Taking the
                            ' item after the focused one in this reversed list therefore means
                            ' moving to the control before it on screen.
                            For Each itm In collectionofobjectstosend.Reverse.Where(Function(x) x.isenabled = True)
                                tablist.Add(itm)
                            Next
                            ' The first test matches controls that hold focus themselves. The
                            ' second uses IsKeyboardFocusWithin for composite entries such as grid
                            ' cells, whose editor holds the focus. An exception from that
                            ' late-bound read is caught and the loop moves on to the next entry.
                            For x = 0 To tablist.Count - 1
                                If tablist(x).isFocused = True AndAlso (x + 1 < tablist.Count - 1) Then
                                    DelayedFocus(tablist(x + 1))
                                    e.Handled = True
                                    Return
                                ElseIf x + 1 < tablist.Count - 1 Then
                                    Try
                                        If tablist(x).IsKeyboardFocusWithin = True Then
                                            DelayedFocus(tablist(x + 1))
                                            e.Handled = True
                                            Return
                                        End If
                                    Catch ex As Exception

                                    End Try
                                Else
                                    ' When the position is at the end of the reversed list, focus
                                    ' goes back to the selected ACUSetupTab header.
                                    ACUSetupTab.SelectedItem.focus
                                    e.Handled = True
                                    Return
                                End If
                            Next
                        End If
                        ' Shift+Tab is consumed on this page even when no target was found, so WPF
                        ' does not move focus on its own.
                        e.Handled = True
                    ElseIf e.Key = Key.Tab Then
                        ' The first ToggleButton inside the inner tab control is appended as the
                        ' last stop of the forward order.
                        Dim toggleButton As Primitives.ToggleButton = tabControls.FindChildByType(Of Primitives.ToggleButton)
                        ' Tab on the Doors tab header enters the current section first, and Tab on
                        ' the section header enters its first inner tab item.
                        If ACUSetupTab.Items(1).isfocused = True Then
                            DelayedFocus(currentSection)
                            e.Handled = True
                        Else
                            If currentSection.IsFocused = True Then
                                DelayedFocus(tabControls.Items(0))
                                e.Handled = True
                                Return
                            ElseIf tabControls.SelectedIndex = 0 Then
                                collectionofobjectstosend.Add(toggleButton)
                                For Each itm In collectionofobjectstosend
                                    tablist.Add(itm)
                                Next
                                For x = 0 To tablist.Count - 1
                                    ' A focused entry moves on only when the next one is both
                                    ' visible and enabled. Otherwise the loop keeps looking. The
                                    ' last entry sends focus to the Doors tab header.
                                    If tablist(x).IsFocused = True Then
                                        If x + 1 < tablist.Count Then
                                            If (tablist(x + 1).visibility = Visibility.Visible) AndAlso (tablist(x + 1).isEnabled = True) Then
                                                DelayedFocus(tablist(x + 1))
                                                e.Handled = True
                                                Return
                                            End If
                                        Else
                                            ACUSetupTab.Items(1).focus
                                            e.Handled = True
                                            Return
                                        End If
                                    ElseIf readerGrid.IsKeyboardFocusWithin Then
                                        If tablist(x).GetType() = GetType(GridViewCell) Then
                                            If tablist(x).isCurrent = True Then
                                                ' If the entry after the current cell is disabled,
                                                ' Tab leaves the page for the Doors tab header
                                                ' rather than stopping on it.
                                                If tablist(x + 1).isEnabled = False AndAlso (tablist(x).GetType = GetType(GridViewCell)) Then
                                                    ACUSetupTab.Items(1).focus
                                                    e.Handled = True
                                                    Return
                                                End If
                                                DelayedFocus(tablist(x + 1))
                                                e.Handled = True
                                                Return
                                            End If
                                        End If
                                    End If
                                Next
                                ' If the key is still unhandled after the walk, focus goes to the
                                ' parameter tab, so Tab always lands somewhere on this page.
                                If e.Handled = False Then
                                    DelayedFocus(paramSection)
                                    e.Handled = True
                                Else
                                End If
                            Else
                            End If
                        End If
                    Else
                    End If
                ElseIf tabControls.SelectedIndex = 1 Or e.OriginalSource.GetType() = GetType(ListBoxItem) Then 'tab control over the readers'
                    ' Dual custody tab: the reader assignment controls are looked up by name
                    ' inside the reader assignment group box, and the section's combos and buttons
                    ' are taken by position.
                    Dim tablist = New ObservableCollection(Of Object)
                    Dim readerAssignmentBox = doorsSetup.FindName("ReaderAssignmentGroupBox")
                    Dim RdrAsnGrid As RadGridView = readerAssignmentBox.FindName("DoorReaderAssignmentGrid")
                    Dim assignedDoor = readerAssignmentBox.FindName("AssignedDoorComboBox")
                    Dim directionCombo = readerAssignmentBox.FindName("DirectionComboBox")
                    Dim antiPassbackChkBx = readerAssignmentBox.FindName("AntiPassbackCheckBox")
                    Dim rteCheckbox = readerAssignmentBox.FindName("RTECheckBox")
                    Dim dualCusTab As Object = tabControls.FindName("DoorDualCustodyParameters")

                    Dim cells As IEnumerable(Of GridViewCell) = RdrAsnGrid.ChildrenOfType(Of GridViewCell)
                    Dim custodyCheckBox As CheckBox = currentSection.FindChildByType(Of CheckBox)()

                    ' All combo boxes and buttons in the section are gathered in visual-tree
                    ' order. ElementAtOrDefault gives Nothing when fewer exist than the position
                    ' asked for.
                    Dim cmb As IEnumerable(Of ComboBox) = currentSection.ChildrenOfType(Of ComboBox)()
                    Dim btn As IEnumerable(Of Button) = currentSection.ChildrenOfType(Of Button)()
                    'these combos have no name'
                    Dim DualCustodyCombo As ComboBox = cmb.ElementAtOrDefault(0)
                    Dim SingleCustodyCombo As ComboBox = cmb.ElementAtOrDefault(1)
                    Dim DoorDualCusTab As ComboBox = cmb.ElementAtOrDefault(2)
                    Dim DoorSingCusTab As ComboBox = cmb.ElementAtOrDefault(3)
                    Dim RexGroupCombo As ComboBox = cmb.ElementAtOrDefault(4)
                    Dim RexUngroupCombo As ComboBox = cmb.ElementAtOrDefault(5)
                    Dim PhoneGroupCombo As ComboBox = cmb.ElementAtOrDefault(6)
                    Dim PhoneUngroupCombo As ComboBox = cmb.ElementAtOrDefault(7)
                    Dim DoorTimeZone As ComboBox = cmb.ElementAtOrDefault(8)
                    Dim DoorLock As ComboBox = cmb.ElementAtOrDefault(9)
                    ' The three clear buttons are taken by position in the same way, in the order
                    ' they appear in the section.
                    Dim SingleCustodyClear As Button = btn.ElementAtOrDefault(0)
                    Dim DualCustodyClear As Button = btn.ElementAtOrDefault(1)
                    Dim PhoneClear As Button = btn.ElementAtOrDefault(2)
                    Dim antiPbMode As Object = doorsSetup.FindName("AntiPassbackModeComboBox")
                    Dim apBegGroup As Object = doorsSetup.FindName("apBegGroupComboBox")
                    Dim apEndGroup As Object = doorsSetup.FindName("apEndGroupComboBox")
                    Dim clearGroupRange As Object = doorsSetup.FindName("ClearGroupRange")
                    Dim apTimeValues As Object = doorsSetup.FindName("apTimeValuesComboBox")
                    Dim globexACcheck As Object = doorsSetup.FindName("GlobalExecAccessCheckBox")

                    ' Forward order on this tab: dual custody tab item, custody check box, the
                    ' custody and REX combos, the clear buttons woven between them, time zone and
                    ' lock, editable reader cells, anti-passback controls, then time values when
                    ' the mode is Timed.
                    With collectionofobjectstosend
                        .Add(dualCusTab)
                        .Add(custodyCheckBox)
                        .Add(DualCustodyCombo)
                        .Add(SingleCustodyCombo)
                        .Add(DoorDualCusTab)
                        .Add(DoorSingCusTab)
                        .Add(RexGroupCombo)
                        .Add(RexUngroupCombo)
                        .Add(SingleCustodyClear)
                        .Add(PhoneGroupCombo)
                        .Add(PhoneUngroupCombo)
                        .Add(DualCustodyClear)
                        .Add(DoorTimeZone)
                        .Add(DoorLock)
                        .Add(PhoneClear)
                        For Each cell In cells
                            If Not DirectCast(cell.DataColumn, Telerik.Windows.Controls.GridViewColumn).IsReadOnly Then
                                .Add(cell)
                            End If
                        Next
                        .Add(antiPbMode)
                        .Add(apBegGroup)
                        .Add(apEndGroup)
                        .Add(clearGroupRange)
                        .Add(globexACcheck)
                        ' As on the parameter tab, time values are included only for the Timed
                        ' anti-passback mode.
                        If antiPbMode.SelectedValue = AntiPassbackMode.Timed Then
                            .Add(apTimeValues)
                        End If
                    End With
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                        If DoorsSetupTab.IsFocused = True Then
                            'shift + tab means that calling focus on the tab controls first tab passes the focus on to the first tab'
                            currentSection.Focus()
                            e.Handled = True
                            Return
                        ElseIf tabControls.SelectedIndex = 1 Then
                            ' The reverse walk works as on the parameter tab: reversed and
                            ' enabled-only, with the next entry in this list being the previous
                            ' control on screen.
                            For Each itm In collectionofobjectstosend.Reverse.Where(Function(x) x.isenabled = True)
                                tablist.Add(itm)
                            Next
                            For x = 0 To tablist.Count - 1
                                If tablist(x).isFocused = True AndAlso (x + 1 < tablist.Count - 1) Then
                                    DelayedFocus(tablist(x + 1))
                                    e.Handled = True
                                    Return
                                Else
                                    Try
                                        If tablist(x).IsKeyboardFocusWithin = True Then
                                            DelayedFocus(tablist(x + 1))
                                            e.Handled = True
                                            Return
                                        End If
                                    Catch ex As Exception

                                    End Try
                                End If
                            Next
                            ' Shift+Tab is consumed here even when nothing matched.
                            e.Handled = True
                        Else
                        End If
                    ElseIf e.Key = Key.Tab Then
                        ' Tab from the Doors header enters the section, and Tab from the section
                        ' header moves to the dual custody tab item.
                        If DoorsSetupTab.IsFocused = True Then
                            currentSection.Focus()
                            e.Handled = True
                            Return
                        ElseIf currentSection.IsFocused = True Then
                            dualCusTab.focus
                            e.Handled = True
                            Return
                        ElseIf tabControls.SelectedIndex = 1 Then
                            'gather up the collection'
                            For Each itm In collectionofobjectstosend
                                tablist.Add(itm)
                            Next
                            For x = 0 To tablist.Count - 1
                                ' The normal forward step applies only when focus is outside the
                                ' reader grid and the focused entry's successor is visible and
                                ' enabled.
                                If (x + 1 < tablist.Count AndAlso tablist(x + 1).visibility = Visibility.Visible AndAlso tablist(x + 1).isEnabled = True) AndAlso (RdrAsnGrid.IsKeyboardFocusWithin = False) AndAlso (tablist(x).isFocused = True) Then
                                    DelayedFocus(tablist(x + 1))
                                    e.Handled = True
                                    Return
                                ElseIf (x + 1 < tablist.Count AndAlso tablist(x + 1).visibility = Visibility.Visible AndAlso tablist(x + 1).isEnabled = False) AndAlso (RdrAsnGrid.IsKeyboardFocusWithin = False) AndAlso (tablist(x).isfocused = True) Then
                                    ' When the successor is disabled, the code scans forward for
                                    ' the first enabled entry. For example, with focus at 3 and
                                    ' entries 4 and 5 disabled, q = 3 checks 4, q = 4 checks 5,
                                    ' and q = 5 finds 6 enabled and focuses it.
                                    Dim q As Integer = x
                                    For q = q To tablist.Count - 1
                                        If (q + 1 < tablist.Count) Then
                                            If tablist(q + 1).isEnabled = True Then
                                                DelayedFocus(tablist(q + 1))
                                                e.Handled = True
                                                Return
                                            Else
                                            End If
                                        End If
                                    Next
                                ElseIf RdrAsnGrid.IsKeyboardFocusWithin = True Then
                                    ' Inside the reader grid, position again comes from the
                                    ' current cell. A disabled entry after it sends focus to the
                                    ' Doors tab header.
                                    If tablist(x).GetType() = GetType(GridViewCell) Then
                                        If tablist(x).isCurrent = True Then
                                            If tablist(x + 1).isEnabled = False AndAlso (tablist(x).GetType = GetType(GridViewCell)) Then
                                                ACUSetupTab.Items(1).focus
                                                e.Handled = True
                                                Return
                                            End If
                                            DelayedFocus(tablist(x + 1))
                                            e.Handled = True
                                            Return
                                        End If
                                    End If
                                ElseIf x = tablist.Count - 1 Then
                                    ' When no earlier branch fired, the last entry returns focus
                                    ' to the selected ACUSetupTab header.
                                    ACUSetupTab.SelectedItem.focus
                                    e.Handled = True
                                    Return
                                End If
                            Next
                        Else
                        End If
                    End If
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 2 Then
                ' Auxiliary outputs page: the tab order is simply the editable cells of the
                ' outputs grid, in visual-tree order.
                Dim auxsetup As AuxiliaryOutputsSetup = auxiliaryOutputsSetup
                Dim outputsGrid As RadGridView = auxsetup.FindName("AuxiliaryOutputsSetupGrid")
                Dim AuxCell = New ObservableCollection(Of GridViewCell)
                For Each cell As GridViewCell In outputsGrid.ChildrenOfType(Of GridViewCell)
                    If cell.Column.IsReadOnly = False Then
                        AuxCell.Add(cell)
                    End If
                Next
                ' Shift+Tab goes backward over enabled cells. The focused cell is found with
                ' IsKeyboardFocusWithin because the cell's editor, not the cell, holds focus. From
                ' the first cell, focus returns to the tab header.
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                    Dim collectionofenabledcellstosend = New ObservableCollection(Of GridViewCell)
                    For Each itm In AuxCell.Reverse.Where(Function(x) x.IsEnabled = True)
                        collectionofenabledcellstosend.Add(itm)
                    Next
                    For I = 0 To collectionofenabledcellstosend.Count - 1
                        If collectionofenabledcellstosend(I).IsKeyboardFocusWithin = True Then
                            If (I + 1 < collectionofenabledcellstosend.Count) Then
                                DelayedFocus(collectionofenabledcellstosend(I + 1))
                                e.Handled = True
                                Return
                            Else
                                ACUSetupTab.SelectedItem.focus
                                e.Handled = True
                                Return
                            End If
                        End If
                    Next
                ElseIf e.Key = Key.Tab Then
                    ' Tab on this page's header puts the first editable cell straight into edit
                    ' mode. This needs at least one editable cell in the grid.
                    If ACUSetupTab.Items(2).IsFocused = True Then
                        AuxCell(0).Focus()
                        AuxCell(0).IsInEditMode = True
                        e.Handled = True
                    Else
                        ' Forward movement uses IsCurrent. For example, with 3 cells and cell 0
                        ' current, cell 1 is focused and the loop exits. With cell 2 current, no
                        ' earlier cell matches, and the first index where x + 1 < 3 fails sends
                        ' focus to the tab header.
                        For x = 0 To AuxCell.Count()
                            If (x + 1 < AuxCell.Count) Then
                                If AuxCell(x).IsCurrent = True Then
                                    DelayedFocus(AuxCell(x + 1))
                                    e.Handled = True
                                    Exit For
                                End If
                            Else
                                ACUSetupTab.SelectedItem.Focus()
                                e.Handled = True
                            End If
                        Next
                    End If
                    ' Tab and Shift+Tab on this page are always consumed, whether or not a target
                    ' was found.
                    e.Handled = True
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 3 Then
                ' Inputs page: the same scheme as the auxiliary outputs page, applied to the
                ' inputs grid.
                Dim inputsPage As InputsSetup = inputsSetup
                Dim inputsGrid As RadGridView = inputsPage.FindName("InputsSetupGrid")
                Dim AuxCell = New ObservableCollection(Of GridViewCell)
                For Each cell As GridViewCell In inputsGrid.ChildrenOfType(Of GridViewCell)
                    If cell.Column.IsReadOnly = False Then
                        AuxCell.Add(cell)
                    End If
                Next
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                    Dim collectionofenabledcellstosend = New ObservableCollection(Of GridViewCell)
                    For Each itm In AuxCell.Reverse.Where(Function(x) x.IsEnabled = True)
                        collectionofenabledcellstosend.Add(itm)
                    Next
                    For I = 0 To collectionofenabledcellstosend.Count - 1
                        If collectionofenabledcellstosend(I).IsKeyboardFocusWithin = True Then
                            If (I + 1 < collectionofenabledcellstosend.Count) Then
                                DelayedFocus(collectionofenabledcellstosend(I + 1))
                                e.Handled = True
                                Return
                            Else
                                ACUSetupTab.SelectedItem.focus
                                e.Handled = True
                                Return
                            End If
                        End If
                    Next
                ElseIf e.Key = Key.Tab Then
                    ' Tab on the inputs header starts editing the first editable cell. This again
                    ' requires at least one editable cell.
                    If ACUSetupTab.Items(3).IsFocused = True Then
                        AuxCell(0).Focus()
                        AuxCell(0).IsInEditMode = True
                        e.Handled = True
                    Else
                        For x = 0 To AuxCell.Count()
                            If (x + 1 < AuxCell.Count) Then
                                If AuxCell(x).IsCurrent = True Then
                                    DelayedFocus(AuxCell(x + 1))
                                    e.Handled = True
                                    Exit For
                                End If
                            Else
                                ACUSetupTab.SelectedItem.Focus()
                                e.Handled = True
                            End If
                        Next
                    End If
                    e.Handled = True
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 4 Then
                ' IOCB page: an inner tab control holds three tabs, each with a grid. From the
                ' page header, focus first goes to the first inner tab header.
                Dim allcells = New ObservableCollection(Of GridViewCell)
                Dim iosetup As IOCBsSetup = iocbsSetup
                Dim rtb As TabControl = iosetup.FindChildByType(Of TabControl)

                If ((ACUSetupTab.SelectedIndex = 4) AndAlso (ACUSetupTab.Items(4).isfocused = True)) Then 'prev tab then shift tab'
                    rtb.Items(0).Focus()
                    e.Handled = True
                ElseIf ((ACUSetupTab.SelectedIndex = 4) AndAlso (rtb.selectedIndex = 0) AndAlso (rtb.Items(0).isfocused = True)) Then
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then

                    ElseIf e.Key = Key.Tab Then
                        Dim iob As RadGridView = iosetup.FindName("IOCBInputsGrid")
                        For Each cell As GridViewCell In iob.ChildrenOfType(Of GridViewCell)
                            If cell.Column.IsReadOnly = False Then
                                allcells.Add(cell)
                            End If
                        Next
                        ' This requires the grid to have at least one editable cell.
                        DelayedFocus(allcells(0))
                    End If
                    e.Handled = True
                ElseIf ((ACUSetupTab.SelectedIndex = 4) AndAlso (rtb.selectedIndex = 1) AndAlso (rtb.Items(1).isfocused = True)) Then
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then

                    ElseIf e.Key = Key.Tab Then
                        Dim iob As RadGridView = iosetup.FindName("IOCBOutputsGrid")
                        For Each cell As GridViewCell In iob.ChildrenOfType(Of GridViewCell)
                            If cell.Column.IsReadOnly = False Then
                                allcells.Add(cell)
                            End If
                        Next
                        DelayedFocus(allcells(0))
                    End If
                    e.Handled = True

                ElseIf ((ACUSetupTab.SelectedIndex = 4) AndAlso (rtb.selectedIndex = 2) AndAlso (rtb.Items(2).isfocused = True)) Then '3 iocb rules tab'
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then

                    ElseIf e.Key = Key.Tab Then
                        ' For the third inner tab, handled is set only on Tab, so Shift+Tab on its
                        ' header is left to the framework.
                        Dim iob As RadGridView = iosetup.FindName("IOCBRules")
                        For Each cell As GridViewCell In iob.ChildrenOfType(Of GridViewCell)
                            If cell.Column.IsReadOnly = False Then
                                allcells.Add(cell)
                            End If
                        Next
                        DelayedFocus(allcells(0))
                        e.Handled = True
                    End If
                Else
                    ' Focus is inside a grid. The grid is taken as the Content of the selected
                    ' inner tab, and its editable cells form the order.
                    Dim gridpoint As RadGridView = rtb.SelectedItem.Content 'get the data from the selectedtab'
                    For Each cell As GridViewCell In gridpoint.ChildrenOfType(Of GridViewCell)
                        If cell.Column.IsReadOnly = False Then
                            allcells.Add(cell)
                        End If
                    Next
                    ' Shift+Tab steps back through the reversed cell list using IsCurrent. At the
                    ' end, focus goes to the page header when the rules tab (index 2) is selected,
                    ' and otherwise to the selected inner tab header.
                    If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                        Dim groupofenabledcells As IEnumerable(Of GridViewCell) = allcells.Reverse
                        Dim currentpos As Integer = groupofenabledcells.Count
                        For I = 0 To currentpos
                            If (I + 1 < allcells.Count) Then
                                If (groupofenabledcells(I).IsCurrent = True) Then
                                    DelayedFocus(groupofenabledcells(I + 1))
                                    e.Handled = True
                                End If
                            ElseIf rtb.selectedindex = 2 Then
                                ACUSetupTab.SelectedItem.focus
                                e.Handled = True
                            Else
                                rtb.SelectedItem.focus
                                e.Handled = True
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        ' Tab steps forward the same way. Running past the last cell leaves for
                        ' the page header from the rules tab, or for the inner tab header from the
                        ' other two.
                        Dim currentpos As Integer = allcells.Count
                        For I = 0 To currentpos
                            If I + 1 < allcells.Count Then
                                If (allcells(I).IsCurrent = True) Then
                                    DelayedFocus(allcells(I + 1))
                                    e.Handled = True
                                End If
                            Else
                                If rtb.selectedindex = 2 Then
                                    ACUSetupTab.SelectedItem.focus
                                    e.Handled = True
                                Else
                                    rtb.SelectedItem.focus
                                    e.Handled = True
                                End If
                            End If
                        Next
                        e.Handled = True
                    End If
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 5 Then
                ' Global IO rules page: the order is the add button, the two check boxes, then
                ' every cell of the rules grid. Read-only cells are not filtered out here.
                Dim iorulesSetup As GlobalIORuleSetup = globalIORuleSetup
                Dim addRuleButton As Button = DirectCast(iorulesSetup.FindName("AddIORule"), Button)
                Dim alarmTrippedChkbox As CheckBox = DirectCast(iorulesSetup.FindName("AlarmTrippedCheckBox"), CheckBox)
                Dim heldOpencheckBox As CheckBox = DirectCast(iorulesSetup.FindName("HeldOpenCheckBox"), CheckBox)
                Dim iorulesgrid = iorulesSetup.FindName("GlobalIORules")
                Dim cells As IEnumerable(Of GridViewCell) = DirectCast(iorulesgrid, RadGridView).ChildrenOfType(Of GridViewCell)
                Dim fulllist = New ObservableCollection(Of Object)
                With fulllist
                    .Add(addRuleButton)
                    .Add(alarmTrippedChkbox)
                    .Add(heldOpencheckBox)
                    For Each cell In cells
                        .Add(cell)
                    Next
                End With
                ' Tab or Shift+Tab on this page's header always moves to the add button first.
                If ACUSetupTab.Items(5).IsFocused = True Then
                    DelayedFocus(addRuleButton)
                    e.Handled = True
                    Return
                End If
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then
                    Dim reversedlist = New ObservableCollection(Of Object)
                    Dim listlength As Integer = fulllist.Count
                    For I = listlength To 0 Step -1
                        ' The reversed, enabled-only list is built inside the outer loop. The
                        ' inner walk matches a focused entry, or one with focus inside it, and
                        ' moves to its successor, which is the control before it on screen.
                        For Each objectx In fulllist.Reverse.Where(Function(x) x.isenabled = True)
                            reversedlist.Add(objectx)
                        Next
                        For x = 0 To reversedlist.Count
                            If reversedlist(x).isFocused = True AndAlso (x + 1 < reversedlist.Count) Then
                                DelayedFocus(reversedlist(x + 1))
                                e.Handled = True
                                Return
                            ElseIf (x + 1 < reversedlist.Count - 1) Then
                                Try
                                    If reversedlist(x).IsKeyboardFocusWithin = True Then
                                        DelayedFocus(reversedlist(x + 1))
                                        e.Handled = True
                                        Return
                                    End If
                                Catch ex As Exception

                                End Try
                            Else
                                ACUSetupTab.SelectedItem.focus
                                e.Handled = True
                                Return
                            End If
                        Next
                    Next
                ElseIf e.Key = Key.Tab Then
                    ' IndexOf on the last element gives Count - 1 unless that same element also
                    ' appears earlier in the list.
                    Dim position = fulllist.IndexOf(fulllist.Last)
                    For I = 0 To position
                        ' The first entry holding focus within it passes focus to the next entry.
                        ' Entries without focus only mark the key handled, and the final index
                        ' sends focus to the page header.
                        If (I + 1 < fulllist.Count AndAlso fulllist(I).iskeyboardfocuswithin = True) Then
                            DelayedFocus(fulllist(I + 1))
                            e.Handled = True
                            Return
                        ElseIf (I + 1 < fulllist.Count AndAlso fulllist(I).IsKeyboardFocusWithin = False) Then
                            e.Handled = True
                        Else
                            ACUSetupTab.SelectedItem.focus
                            e.Handled = True
                        End If
                    Next
                End If
            ElseIf PanelTabs.SelectedIndex <> 2 AndAlso ACUSetupTab.SelectedIndex = 6 Then 'acu information'
                ' ACU information page: the four output combos come from the information view, and
                ' the jumper check boxes and combos follow from the jumper setup, giving 11
                ' entries in all.
                Dim ACUInfo As AcuInformationSetup = ACUInformationSetup
                Dim acuCollection = New ObservableCollection(Of Object)
                Dim pwrFailure As Object = ACUInfo.FindName("PowerFailureComboBox")
                Dim timeDelay As Object = ACUInfo.FindName("TimeDelayComboBox")
                Dim invalidCred As Object = ACUInfo.FindName("InvalidCredOutputComboBox")
                Dim keyPadDuress As Object = ACUInfo.FindName("KeypadDuressComboBox")

                Dim jumperstuff As JumperSetup = JumperSetup
                Dim cardCountDown As Object = jumperstuff.FindName("CardCountdownCheckBox")
                Dim readerLedsEnabled As Object = jumperstuff.FindName("ReaderLEDEnabledCheckBox")
                Dim readerLed As Object = jumperstuff.FindName("ReaderLEDCheckBox")
                Dim extendedEntry As Object = jumperstuff.FindName("ExtendedEntryCheckBox")
                Dim lockoutSkip As Object = jumperstuff.FindName("LockoutSkipCheckBox")
                Dim supervisionMode As Object = jumperstuff.FindName("SupervisionModeComboBox")
                Dim ReaderJumpers As Object = jumperstuff.FindName("ReaderJumpersComboBox")

                With acuCollection
                    .Add(pwrFailure)
                    .Add(timeDelay)
                    .Add(invalidCred)
                    .Add(keyPadDuress)
                    .Add(cardCountDown)
                    .Add(readerLedsEnabled)
                    .Add(readerLed)
                    .Add(extendedEntry)
                    .Add(lockoutSkip)
                    .Add(supervisionMode)
                    .Add(ReaderJumpers)
                End With
                If ((Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift) Then
                    For I As Integer = acuCollection.Count - 1 To 0 Step -1
                        If (acuCollection(I).isFocused = True AndAlso (I - 1 < acuCollection.Count) AndAlso (I - 1 > -1)) Then
                            DelayedFocus(acuCollection(I - 1))
                            e.Handled = True
                            Return
                        ElseIf (acuCollection(I).IsKeyboardFocusWithin = True AndAlso (I - 1 > 0)) Then
                            DelayedFocus(acuCollection(I - 1))
                            e.Handled = True
                            Return
                        ElseIf I - 1 < 0 Then
                            ACUSetupTab.SelectedItem.focus
                            e.Handled = True
                            Return
                        End If
                    Next
                End If
                If e.Key = Key.Tab Then
                    ' Tab on this page's header goes straight to the power failure combo, calling
                    ' Focus on it directly rather than through DelayedFocus.
                    If ACUSetupTab.Items(6).isfocused = True Then
                        pwrFailure.focus
                        e.Handled = True
                    Else
                        For I = 0 To acuCollection.Count - 1
                            ' Forward step: a focused entry hands focus to the next one. Unfocused
                            ' entries only mark the key handled, and the last index returns focus
                            ' to the page header.
                            If (I + 1 < acuCollection.Count) AndAlso acuCollection(I).isfocused = True Then
                                DelayedFocus(acuCollection(I + 1))
                                e.Handled = True
                                Return
                            ElseIf (I + 1 < acuCollection.Count) AndAlso acuCollection(I).isfocused = False Then
                                e.Handled = True
                            Else
                                ACUSetupTab.SelectedItem.focus
                                e.Handled = True
                            End If
                        Next
                    End If
                End If
                'end main tab control.
            ElseIf PanelTabs.SelectedIndex = 2 Then
                ' Elevator page: the bank view's controls are reached through a chain of FindName
                ' lookups, from bank setup to ECU viewer to ECU details to ECU panel setup. Each
                ' step needs the named element present and of the declared type.
                Dim seteverything = New ObservableCollection(Of Object)
                Dim setup = New ObservableCollection(Of Object)

                Dim ElevatorTabLayout As TabItem = ElevatorsTab
                Dim addbutton As Button = DirectCast(ElevatorTabLayout.FindName("AddBankButton"), Button)
                Dim Listing As ComboBox = DirectCast(ElevatorTabLayout.FindName("ElevatorBankListing"), ComboBox)
                Dim elevatorSetup As ElevatorBankSetup = DirectCast(ElevatorTabLayout.FindName("bankSetup"), ElevatorBankSetup)
                Dim elevatorSetupContent = elevatorSetup.FindName("ElevatorsTabContent")
                ' Several of these lookups are late-bound calls on Object values, so a missing
                ' element only shows up when the next call is made on Nothing.
                Dim panelsListing = elevatorSetupContent.findname("ElevatorPanelsListing")
                Dim elevatorViewer = elevatorSetupContent.findName("ecuSetup")
                Dim ecuSetupInfo As TabControl = elevatorViewer.findName("ElevatorPanelDetails")
                Dim ecuInfoLayout As TabItem = ecuSetupInfo.FindName("ECUInformationTab")
                Dim ecuInfoLayout2 As Grid = ecuInfoLayout.FindName("ECUSetupGrid")
                Dim ecuSetup As PanelSetup = ecuInfoLayout2.FindName("EcuPanelSetup")
                Dim acuName As TextBox = ecuSetup.FindName("NameTextBox")
                Dim serialNo As TextBox = ecuSetup.FindName("SerialNumberTextBox")
                Dim acuPass As TextBox = ecuSetup.FindName("PasswordTextBox")
                Dim status As ComboBox = ecuSetup.FindName("ThePanelStatus")
                Dim geo As ComboBox = ecuSetup.FindName("GeoZoneComboBox")
                Dim location As TextBox = ecuSetup.FindName("LocationTextBox")
                Dim communication As ComboBox = ecuSetup.FindName("CommunicationComboBox")
                Dim ChangeBankBtn As Button = ecuInfoLayout.FindName("ChangeBank")
                Dim bankName As TextBox = elevatorSetup.FindName("BankNameTextBox")
                Dim viewFloors = elevatorSetup.FindName("ViewFloors")
                Dim bankGridDock As DockPanel = elevatorSetup.FindName("BankGridDockPanel")
                Dim floorsgrid = viewFloors.FindName("FloorsGridView")
                ' The floor grid's cells are gathered now and appended after the bank fields
                ' whichever ECU details tab is shown.
                Dim cells As IEnumerable(Of GridViewCell) = DirectCast(floorsgrid, RadGridView).ChildrenOfType(Of GridViewCell)
                'collection for the bank setup view to be iterated through'
                With setup
                    ' The list starts with the container elements, then adds the fields of the ECU
                    ' details tab selected by index: 0 for panel settings, 1 for elevator timing,
                    ' 2 for jumpers.
                    .Add(ElevatorTabLayout)
                    .Add(addbutton)
                    .Add(Listing)
                    .Add(elevatorSetupContent)
                    .Add(ecuSetupInfo)
                    .Add(ecuInfoLayout)
                    If ecuSetupInfo.SelectedIndex = 0 Then
                        'acu layout'
                        .Add(acuName)
                        .Add(serialNo)
                        .Add(acuPass)
                        .Add(status)
                        .Add(geo)
                        .Add(location)
                        .Add(communication)
                        ' The communication mode picks the extra fields as on the ACU page: serial
                        ' adds baud, COM port and comms server; TCP/IP adds COM port, IP and comms
                        ' server; index 2 adds six fields.
                        If communication.SelectedIndex = 0 Then
                            'serial'
                            Dim baudRate As ComboBox = ecuSetup.FindName("BaudComboBox")
                            .Add(baudRate)
                            Dim comPort As TextBox = ecuSetup.FindName("ComPortTextBox")
                            .Add(comPort)
                            Dim commsServer As ComboBox = ecuSetup.FindName("CommsServerComboBox")
                            .Add(commsServer)
                        ElseIf communication.SelectedIndex = 1 Then
                            'TCP'
                            Dim comPort As TextBox = ecuSetup.FindName("ComPortTextBox")
                            .Add(comPort)
                            Dim ipAddress As TextBox = ecuSetup.FindName("IPTextBox")
                            .Add(ipAddress)
                            Dim commServer As ComboBox = ecuSetup.FindName("CommsServerComboBox")
                            .Add(commServer)
                        ElseIf communication.SelectedIndex = 2 Then
                            'otherwise'
                            Dim comPort As TextBox = ecuSetup.FindName("ComPortTextBox")
                            .Add(comPort)
                            Dim reverse As ComboBox = ecuSetup.FindName("ReverseComboBox")
                            .Add(reverse)
                            Dim clearMaster As Button = ecuSetup.FindName("ClearMasterPanel")
                            .Add(clearMaster)
                            Dim target As TextBox = ecuSetup.FindName("TargetIPTextBox")
                            .Add(target)
                            Dim failureIP As TextBox = ecuSetup.FindName("FailureComsIPTextBox")
                            .Add(failureIP)
                            Dim comsServer As ComboBox = ecuSetup.FindName("CommsServerComboBox")
                            .Add(comsServer)
                        End If
                        Dim firmandPing As DockPanel = ecuSetup.FindName("FirmwareAndPing")
                        Dim mypingbtn As Button = firmandPing.FindName("PingPanel")
                        ' The ping and change-bank buttons join the order only when they are both
                        ' enabled and visible. The bank name always ends this group.
                        If mypingbtn.IsEnabled AndAlso mypingbtn.Visibility = Visibility.Visible Then
                            .Add(mypingbtn)
                        End If
                        If ChangeBankBtn.IsEnabled AndAlso ChangeBankBtn.Visibility = Visibility.Visible Then
                            .Add(ChangeBankBtn)
                        End If
                        .Add(bankName)
                    ElseIf ecuSetupInfo.SelectedIndex = 1 Then
                        'elevators'
                        .Add(ecuSetupInfo.SelectedItem)
                        ' Elevator timing tab: its two timing combos are found by name inside the
                        ' elevator stack panel.
                        Dim viewerstack As StackPanel = ecuSetupInfo.FindName("ElevatorStackPanel")
                        Dim enteringfloorcounter As ComboBox = viewerstack.FindName("FloorSelectionTimeButton")
                        Dim weightcombo As ComboBox = viewerstack.FindName("PhoneSelectionTimeButton")
                        .Add(enteringfloorcounter)
                        .Add(weightcombo)
                    ElseIf ecuSetupInfo.SelectedIndex = 2 Then 'LAYER 4'
                        .Add(ecuSetupInfo.SelectedItem)
                        ' Jumper tab: the first three check boxes are always added. The remaining
                        ' jumper controls are added only when they exist and are visible, so the
                        ' order follows what the jumper view currently shows.
                        Dim jumpers As JumperSetup = ecuSetupInfo.FindName("jmprSetup")
                        Dim cardCountDown As CheckBox = jumpers.FindName("CardCountdownCheckBox")
                        .Add(cardCountDown)
                        Dim readerLEDEnabled As CheckBox = jumpers.FindName("ReaderLEDEnabledCheckBox")
                        .Add(readerLEDEnabled)
                        Dim readerLED As CheckBox = jumpers.FindName("ReaderLEDCheckBox")
                        .Add(readerLED)
                        Dim extendedEntry As CheckBox = jumpers.FindName("ExtendedEntryCheckBox")
                        If extendedEntry IsNot Nothing AndAlso extendedEntry.Visibility = Visibility.Visible Then .Add(extendedEntry)
                        Dim lockoutSkip As CheckBox = jumpers.FindName("LockoutSkipCheckBox")
                        If lockoutSkip IsNot Nothing AndAlso lockoutSkip.Visibility = Visibility.Visible Then .Add(lockoutSkip)
                        Dim iOCBComms As CheckBox = jumpers.FindName("IOCBCommsCheckBox")
                        If iOCBComms IsNot Nothing AndAlso iOCBComms.Visibility = Visibility.Visible Then .Add(iOCBComms)
                        Dim superVisionMode As ComboBox = jumpers.FindName("SupervisionModeComboBox")
                        If superVisionMode IsNot Nothing AndAlso superVisionMode.Visibility = Visibility.Visible Then .Add(superVisionMode)
                        Dim readerJumpers As ComboBox = jumpers.FindName("ReaderJumpersComboBox")
                        If readerJumpers IsNot Nothing AndAlso readerJumpers.Visibility = Visibility.Visible Then .Add(readerJumpers)
                        .Add(bankName)
                    End If
                End With
                'collection for added gridviewcells and the bank setup view to be iterated through'
                For Each cell In cells
                    ' Only floor cells in editable columns join the order, as on the door pages.
                    If DirectCast(cell.DataColumn, Telerik.Windows.Controls.GridViewColumn).IsReadOnly = False Then
                        setup.Add(cell)
                    End If
                Next
                ' Disabled entries are dropped. seteverything is the final forward order for this
                ' page.
                For Each itm In setup.Where(Function(x) x.isenabled = True)
                    seteverything.Add(itm)
                Next
                ' Shift+Tab is left to the default navigation.
                If (Keyboard.Modifiers And ModifierKeys.Shift) = ModifierKeys.Shift Then Return
                ' The focused entry hands focus to the next one. When no entry matches, the key
                ' stays unhandled and WPF's own Tab traversal applies.
                For x = 0 To seteverything.Count - 1
                    If seteverything(x).isfocused = True Then
                        If (x + 1 < seteverything.Count - 1) Then
                            DelayedFocus(seteverything(x + 1))
                            e.Handled = True
                            Return
                        End If
                    End If
                Next
            End If
        Else
        End If
    End Sub

End Class
