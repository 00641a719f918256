' Implements custom keyboard navigation for a person page that is built from tabs, expanders,
' combo boxes, buttons and grids. It works through one KeyDown handler, which reads the exact type
' of the element that raised the key. Arrow and Space keys move selection inside tab strips, list
' boxes and combo boxes, and Enter or Space raises Click on buttons. When keyboard focus is inside
' PersonTabs, Tab and Shift+Tab follow a hand-built focus order for the selected tab, which is
' rebuilt from named elements on each key press. Every focus move goes through DelayedFocus, and a
' handled key sets e.Handled so that WPF skips its default Tab traversal.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page

#Region "Keyboard Navigations"

    ''' <summary>
    ''' Runs the checks one after another rather than as a single chain, so one key press can pass
    ''' through several blocks. Members of e.OriginalSource and of items in the Object lists are
    ''' resolved at run time by late binding. Their casing therefore varies freely, and a missing
    ''' member fails only when the line runs.
    ''' </summary>
    Private Sub Page_KeyDown(sender As Object, e As KeyEventArgs)

        ' The inner branches compare e.Key against specific arrows, so only Left, Right, Up and
        ' Down change a selection here.
        If (e.Key = Key.Left Or e.Key = Key.Right Or Key.Up Or Key.Down) Then
            ' GetType equality matches only the exact TabItem type, so a subclass of TabItem is
            ' not treated as a tab here.
            If e.OriginalSource.GetType = GetType(TabItem) Then
                If e.Key = Key.Left Or e.Key = Key.Up Then
                    ' Moves to the previous tab only when that tab is visible. For example, with
                    ' SelectedIndex 2 and item 1 visible, the selection becomes 1. If item 1 is
                    ' hidden, nothing changes and the key stays unhandled.
                    Dim parent = e.OriginalSource.Parent
                    If parent.selectedIndex - 1 > -1 Then
                        If parent.items(e.OriginalSource.parent.selectedindex - 1).isvisible = True Then
                            parent.SelectedIndex = parent.SelectedIndex - 1
                            e.Handled = True
                        End If
                    End If
                ElseIf e.Key = Key.Right Or e.Key = Key.Down Then
                    Dim parent = e.OriginalSource.Parent
                    ' Upper bound check: with 4 tabs and SelectedIndex 3, 3 + 1 < 4 is false, so
                    ' selection stops at the last tab and does not wrap.
                    If parent.selectedindex + 1 < parent.Items.Count Then
                        If parent.items(e.OriginalSource.parent.selectedindex + 1).isvisible = True Then
                            parent.SelectedIndex = parent.SelectedIndex + 1
                            e.Handled = True
                        End If
                    End If
                End If
            End If

            ' An Expander hosted inside a ListBox item gets Up and Down as list navigation. The
            ' code walks from its visual parent up to the owning ListBox and steps that list's
            ' SelectedIndex.
            If e.OriginalSource.GetType = GetType(Expander) Then
                If e.Key = Key.Down Then
                    Dim parent = VisualTreeHelper.GetParent(e.OriginalSource)
                    Dim parentListBox = parent.GetVisualParent(Of ListBox)
                    ' With 3 items and SelectedIndex 2, 2 + 1 < 3 fails, so the last item stays
                    ' selected.
                    If (parentListBox.SelectedIndex + 1) < parentListBox.Items.Count Then
                        parentListBox.SelectedIndex += 1
                        e.Handled = True
                    End If
                ElseIf e.Key = Key.Up Then
                    Dim parent = VisualTreeHelper.GetParent(e.OriginalSource)
                    Dim parentListBox = parent.GetVisualParent(Of ListBox)
                    ' When nothing is selected, SelectedIndex is -1, so -2 >= 0 fails and Up does
                    ' nothing.
                    If (parentListBox.SelectedIndex - 1) >= 0 Then
                        parentListBox.SelectedIndex -= 1
                        e.Handled = True
                    End If
                End If
            End If
        End If

        ' Space toggles the drop-down of either a standard ComboBox or a Telerik RadComboBox. The
        ' late-bound IsDropDownOpen lets one line serve both types.
        If e.OriginalSource.GetType = GetType(ComboBox) Or e.OriginalSource.GetType = GetType(Telerik.Windows.Controls.RadComboBox) Then
            If e.Key = Key.Space Then
                e.OriginalSource.IsDropDownOpen = Not e.OriginalSource.IsDropDownOpen
                e.Handled = True
            End If
        End If

        ' When focus sits on an item in an open drop-down, ItemsControlFromItemContainer finds the
        ' owning ComboBox, so Space, Up and Down act on the box itself.
        If e.OriginalSource.GetType = GetType(ComboBoxItem) Then
            If e.Key = Key.Space Then
                Dim box As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                box.IsDropDownOpen = Not box.IsDropDownOpen
                e.Handled = True
            End If
            If e.Key = Key.Up Then
                Dim box As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                ' Up and Down clamp to the item range without wrapping. For example, at index 0,
                ' Up leaves the selection alone.
                If box.SelectedIndex - 1 > -1 Then
                    box.SelectedIndex -= 1
                    e.Handled = True
                End If
            End If
            If e.Key = Key.Down Then
                Dim box As ComboBox = ItemsControl.ItemsControlFromItemContainer(e.OriginalSource)
                If box.SelectedIndex + 1 < box.items.count Then
                    box.SelectedIndex += 1
                    e.Handled = True
                End If
            End If
        End If

        ' Enter or Space on a plain Button raises Button.ClickEvent with the button as source,
        ' which runs its Click handlers from the keyboard.
        If e.OriginalSource.GetType = GetType(Button) Then
            If e.Key = Key.Return Or e.Key = Key.Space Then
                Dim clickedButton = DirectCast(e.OriginalSource, Button)
                Dim newEventArgs As New RoutedEventArgs(Button.ClickEvent, clickedButton)
                clickedButton.RaiseEvent(newEventArgs)
                newEventArgs.Handled = True
            End If
        End If


        ' Tab handling is scoped to focus inside PersonTabs. Each selected tab has its own ordered
        ' list of focus stops, and the branches are tried in order of tab selection.
        If PersonTabs.IsKeyboardFocusWithin Then
            If e.Key = Key.Tab Then
                ' The Credentials order is rebuilt on every Tab from FindName lookups. This keeps
                ' it in step with which expanders are open at that moment.
                If CredentialsTab.IsSelected AndAlso CredentialsTab.IsKeyboardFocusWithin Then
                    Dim CredOrderedList = New ObservableCollection(Of Object)
                    Dim AddCred As Telerik.Windows.Controls.RadSplitButton = CredentialsTab.FindName("AddCredential")
                    Dim PrintCred As Button = CredentialsTab.FindName("PrintCredential")
                    Dim DeleteCred As Button = CredentialsTab.FindName("DeleteCredential")
                    Dim CardBatch As TextBox = CredentialsTab.FindName("CardBatch")
                    Dim CardNumber As TextBox = CredentialsTab.FindName("CardNumber")
                    Dim CardPIN As TextBox = CredentialsTab.FindName("CardPin")
                    Dim MaskedPinNumber As PasswordBox = CredentialsTab.FindName("MaskedPINNumber")
                    Dim CredentialDescription As TextBox = CredentialsTab.FindName("CredentialDescription")
                    Dim CloneCred As Telerik.Windows.Controls.RadSplitButton = CredentialsTab.FindName("CloneCredential")
                    Dim PreviousCredential As Button = CredentialsTab.FindName("PreviousCredential")
                    Dim CredentialPaging As ComboBox = CredentialsTab.FindName("CredentialPageSelector")
                    Dim NextCredential As Button = CredentialsTab.FindName("NextCredential")
                    Dim ActiveCredentialCheckbox As CheckBox = CredentialsTab.FindName("ActiveCheckBox")
                    Dim CredentialsAssignmentGB As GroupBox = CredentialsTab.FindName("CredentialAssignment")
                    Dim ExpandersList As New ObservableCollection(Of Expander)
                    Dim GroupCheckBoxes As New ObservableCollection(Of System.Windows.Controls.CheckBox)

                    For Each groupExpander In CredentialsAssignmentGB.ChildrenOfType(Of Expander)
                        ExpandersList.Add(groupExpander)
                    Next

                    For Each groupCheckbox In CredentialsAssignmentGB.ChildrenOfType(Of CheckBox)
                        If groupCheckbox.Name = "CredentialSiteEnrollment" Then GroupCheckBoxes.Add(groupCheckbox)
                    Next

                    ' Header controls come first, in the fixed order the user tabs through them.
                    With CredOrderedList
                        .Add(AddCred)
                        .Add(PrintCred)
                        .Add(DeleteCred)
                        .Add(CardBatch)
                        .Add(CardNumber)
                        .Add(CardPIN)
                        .Add(MaskedPinNumber)
                        .Add(CredentialDescription)
                    End With

                    ' Each expander contributes its header and its first CheckBox. An expanded one
                    ' also adds six inner fields found by name in its first ItemsControl. For
                    ' example, two expanders with one expanded give 2 + 8 = 10 entries here.
                    For Each groupExpander In CredentialsAssignmentGB.ChildrenOfType(Of Expander)
                        CredOrderedList.Add(groupExpander)
                        CredOrderedList.Add(groupExpander.FindChildByType(Of CheckBox))
                        If groupExpander.IsExpanded Then
                            Dim groupList = groupExpander.FindChildByType(Of ItemsControl)
                            With CredOrderedList
                                .Add(CType(groupList.FindName("Groups"), ItemsControl).FindChildByType(Of CheckBox))
                                .Add(groupList.FindName("IsTemporary"))
                                .Add(groupList.FindName("ValidFromPicker"))
                                .Add(groupList.FindName("ValidToPicker"))
                                .Add(groupList.FindName("LimitedUses"))
                                .Add(groupList.FindName("TemporaryGroup"))
                            End With
                        End If
                    Next

                    ' Footer controls close the order, after every expander entry.
                    With CredOrderedList
                        .Add(CloneCred)
                        .Add(PreviousCredential)
                        .Add(CredentialPaging)
                        .Add(NextCredential)
                        .Add(ActiveCredentialCheckbox)
                    End With

                    ' Only entries that are enabled and visible become focus stops, so hidden or
                    ' disabled controls are skipped without any gaps in the indices.
                    Dim activeCheck = New ObservableCollection(Of Object)
                    For Each checkObject In CredOrderedList
                        If checkObject.isenabled = True AndAlso checkObject.isvisible = True Then activeCheck.Add(checkObject)
                    Next

                    ' Comparing with Nothing means comparing with ModifierKeys.None (0). Any held
                    ' modifier, Shift included, selects the backward direction.
                    If Keyboard.Modifiers <> Nothing Then
                        ' Scans from the end to find the focused entry and then focuses the one
                        ' before it. For example, with 5 stops and focus on index 3,
                        ' activeCheck(2) gets focus.
                        For i = (activeCheck.Count - 1) To 0 Step -1
                            If (i - 1) > -1 Then
                                If activeCheck(i).isfocused = True Then
                                    If activeCheck(i - 1).isenabled = True Then
                                        DelayedFocus(activeCheck(i - 1))
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                ElseIf activeCheck(i - 1).isenabled = False Then
                                    If (i - 1) > 0 Then e.Handled = True
                                End If
                            Else
                                If System.Windows.Input.Keyboard.FocusedElement.ToString = "GroupActiveCheckBox" Then
                                    DelayedFocus(activeCheck(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                End If
                                DelayedFocus(PersonTabs.selectedItem)
                                e.Handled = True
                                Exit Sub
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        ' Tab on the Credentials tab header enters the order at the add-credential
                        ' split button.
                        If CredentialsTab.IsFocused Then
                            DelayedFocus(AddCred)
                        Else
                            ' The forward path runs only while PersonTabs.SelectedIndex is 0.
                            If PersonTabs.SelectedIndex = 0 Then
                                ' Mirrors the backward scan: the focused entry at i passes focus
                                ' to i + 1. When the loop reaches the last index, the Else branch
                                ' sends focus back to the tab header. For example, with 6 stops
                                ' and focus on index 5, 6 < 6 fails and the header is focused.
                                For i = 0 To (activeCheck.Count - 1)
                                    If (i + 1) < activeCheck.Count Then
                                        If activeCheck(i).isfocused = True Then
                                            If activeCheck(i + 1).isenabled = True Then
                                                DelayedFocus(activeCheck(i + 1))
                                                e.Handled = True
                                                Exit Sub
                                            End If
                                        ElseIf activeCheck(i + 1).isenabled = False Then
                                            If (i + 1) < activeCheck.Count Then e.Handled = True
                                        End If
                                    Else
                                        If System.Windows.Input.Keyboard.FocusedElement.ToString = "GroupActiveCheckBox" Then
                                            DelayedFocus(activeCheck(i + 1))
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                        DelayedFocus(PersonTabs.selectedItem)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Next
                            End If
                        End If
                    End If
                ElseIf OptionalFieldsTab.IsSelected Then
                    ' The optional fields are generated from a DataTemplate. Their TextBox has to
                    ' be found through the first item container and that container's template, so
                    ' this relies on container 0 already being generated.
                    If e.Key = Key.Tab Then
                        If OptionalFieldsTab.IsFocused Then
                            Dim contpres As ContentPresenter = CommonOptionalFieldsItemsControl.ItemContainerGenerator.ContainerFromIndex(0)
                            Dim datatemp As DataTemplate = contpres.ContentTemplate
                            Dim firstFieldTextBox As UIElement = datatemp.FindName("OptionalFieldTextBox", contpres)
                            DelayedFocus(firstFieldTextBox)
                            e.Handled = True
                        ElseIf CommonOptionalFieldsItemsControl.ItemContainerGenerator.ContainerFromIndex(0).FindChildByType(Of TextBox).IsFocused Then
                            If Keyboard.Modifiers <> Nothing Then
                                DelayedFocus(OptionalFieldsTab)
                                e.Handled = True
                            Else

                            End If
                        Else
                        End If
                    Else
                    End If

                ElseIf GeneralInfoTab.IsSelected Then
                    ' General Info has one custom stop, the comment box. Shift+Tab from it returns
                    ' to the tab header before the forward check runs.
                    If Keyboard.Modifiers <> Nothing AndAlso CommentTextBox.IsFocused = True Then
                        DelayedFocus(GeneralInfoTab)
                        e.Handled = True
                        Exit Sub
                    End If
                    ' Tab from anywhere other than the comment box jumps to it, and Tab from the
                    ' comment box goes back to the tab header. Together these form a two-step
                    ' cycle.
                    If e.Key = Key.Tab Then
                        If CommentTextBox.IsFocused = False Then
                            DelayedFocus(CommentTextBox)
                            e.Handled = True
                            Exit Sub
                        Else
                            DelayedFocus(GeneralInfoTab)
                            e.Handled = True
                        End If
                    Else
                    End If

                ElseIf SiteEnrolmentTab.IsSelected Then
                    ' CombinedList holds only cells of columns that are not read-only, in the
                    ' visual order ChildrenOfType yields. ElementList supplies the first CheckBox
                    ' used to enter the grid from its header.
                    Dim ElementList = SiteEnrolmentGridView.ChildrenOfType(Of CheckBox)
                    Dim CombinedList As New ObservableCollection(Of GridViewCell)
                    For Each cell In SiteEnrolmentGridView.ChildrenOfType(Of GridViewCell)
                        If cell.Column.IsReadOnly = False Then
                            CombinedList.Add(cell)
                        End If
                    Next

                    ' Backward step through the editable cells. A cell whose content is a CheckBox
                    ' passes focus to the CheckBox itself, and any other cell is focused as a
                    ' whole.
                    If Keyboard.Modifiers <> Nothing Then
                        For i = (CombinedList.Count - 1) To 0 Step -1
                            If (CombinedList(i).IsFocused Or CombinedList(i).IsKeyboardFocusWithin) AndAlso (i - 1) > -1 Then
                                If CombinedList(i - 1).content.GetType = GetType(CheckBox) Then
                                    DelayedFocus(CombinedList(i - 1).content)
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    DelayedFocus(CombinedList(i - 1))
                                    e.Handled = True
                                    Exit Sub
                                End If
                            ElseIf i = 0 Then
                                DelayedFocus(SiteEnrolmentTab)
                                e.Handled = True
                                Exit Sub
                            End If
                        Next
                    ElseIf e.Key = Key.Tab Then
                        ' Tab on the header enters the grid at the first CheckBox found in it.
                        If SiteEnrolmentTab.IsFocused Then
                            DelayedFocus(ElementList(0))
                        ElseIf SiteEnrolmentTab.IsKeyboardFocusWithin Then
                            For i = 0 To (CombinedList.Count - 1)
                                If (CombinedList(i).IsFocused Or CombinedList(i).IsKeyboardFocusWithin) AndAlso (i + 1) < CombinedList.Count Then
                                    If CombinedList(i + 1).content.GetType = GetType(CheckBox) Then
                                        DelayedFocus(CombinedList(i + 1).content)
                                    Else
                                        DelayedFocus(CombinedList(i + 1))
                                    End If
                                    e.Handled = True
                                    Exit Sub
                                Else
                                    ' If the scan reaches the last cell without moving focus, Tab
                                    ' wraps back to the tab header. This also covers focus sitting
                                    ' on the last cell.
                                    If (i + 1) >= CombinedList.Count() Then
                                        DelayedFocus(SiteEnrolmentTab)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If
                    End If

                ElseIf TransactionsTab.IsSelected Then
                    ' Tab on the Transactions header enters at the live checkbox. Otherwise a
                    ' fixed order of four controls is used.
                    If TransactionsTab.IsFocused Then
                        DelayedFocus(IsLiveCheckBox)
                        e.Handled = True
                    Else
                        Dim IncludeNotFoundCheckBox As CheckBox = TransactionsTab.FindName("IncludeNotFound")
                        Dim TransactionsRefresh As Button = TransactionsTab.FindName("TransRefresh")
                        Dim TransactionsGrid As DataGrid = TransactionsTab.FindName("TransactionsGrid")
                        Dim OrderedList = New ObservableCollection(Of Object)
                        With OrderedList
                            .Add(IsLiveCheckBox)
                            .Add(IncludeNotFound)
                            .Add(TransactionsRefresh)
                            .Add(TransactionsGrid)
                        End With

                        ' Backward: an entry that holds focus, or holds focus within it, passes
                        ' focus to the entry before it. The first entry sends focus back to the
                        ' tab header.
                        If Keyboard.Modifiers <> Nothing Then
                            For i = (OrderedList.Count - 1) To 0 Step -1
                                If OrderedList(i).isfocused = True Or OrderedList(i).iskeyboardfocuswithin = True Then
                                    If (i - 1) > -1 Then
                                        DelayedFocus(OrderedList(i - 1))
                                        e.Handled = True
                                        Exit Sub
                                    Else
                                        DelayedFocus(TransactionsTab)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        ElseIf e.Key = Key.Tab Then
                            For i = 0 To (OrderedList.Count - 1)
                                ' A DataGrid counts as current when focus is anywhere inside it,
                                ' such as on a row or cell. The other entries must hold focus
                                ' directly.
                                If OrderedList(i).isfocused = True Or (OrderedList(i).GetType() = GetType(DataGrid) AndAlso OrderedList(i).iskeyboardfocuswithin) Then
                                    If (i + 1) < OrderedList.Count() Then
                                        DelayedFocus(OrderedList(i + 1))
                                        ' Entering the grid selects row 0 and focuses that row's
                                        ' container, so the keyboard lands on a row rather than on
                                        ' the grid shell.
                                        If OrderedList(i + 1).GetType() = GetType(DataGrid) Then
                                            OrderedList(i + 1).selectedIndex = 0
                                            DelayedFocus(TransactionsGrid.ItemContainerGenerator.ContainerFromIndex(0))
                                        End If
                                        e.Handled = True
                                        Exit Sub
                                    Else
                                        DelayedFocus(TransactionsTab)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                End If
                            Next
                        End If

                    End If

                ElseIf Visits.IsSelected Then
                    ' Tab on the Visits header enters at the schedule button. Otherwise an order
                    ' is built only when the scheduled-visits grid has cells, and without cells
                    ' the key is left unhandled.
                    If Visits.IsFocused Then
                        DelayedFocus(ScheduleVisit)
                        e.Handled = True
                    Else
                        Dim AttendeeCellGroup = ScheduledVisitsGridView.ChildrenOfType(Of GridViewCell)
                        If AttendeeCellGroup.Count > 0 Then
                            Dim ScheduleButton As Button = Visits.FindName("ScheduleVisit")
                            Dim AddAttendeeButton As Button = Visits.FindName("ShowAddAttendeePopUp")
                            Dim RemoveAttendeeEnum = AttendeesGroupBox.ChildrenOfType(Of Button)
                            Dim CommentBox As TextBox = Visits.FindName("Comment")
                            Dim OrderedList = New ObservableCollection(Of Object)
                            OrderedList.Add(ScheduleButton)
                            ' The order is: schedule button, then grid cells that have content,
                            ' then the comment box and add-attendee button if found, then buttons
                            ' whose content text is "Remove".
                            For Each cell In AttendeeCellGroup
                                If cell.Content IsNot Nothing Then OrderedList.Add(cell)
                            Next
                            If Not IsNothing(CommentBox) Then OrderedList.Add(CommentBox)
                            If Not IsNothing(AddAttendeeButton) Then OrderedList.Add(AddAttendeeButton)
                            If Not IsNothing(RemoveAttendeeEnum) Then
                                For Each remButton In RemoveAttendeeEnum
                                    If remButton.content.ToString = "Remove" Then OrderedList.Add(remButton)
                                Next
                            End If

                            ' Backward scan, where entry 0 always sends focus to the Visits
                            ' header. A RadSplitButton passes focus to its Content rather than to
                            ' itself.
                            If Keyboard.Modifiers <> Nothing Then
                                For i = (OrderedList.Count - 1) To 0 Step -1
                                    If (i - 1) > -1 Then
                                        If OrderedList(i).isfocused = True Or OrderedList(i).iskeyboardfocuswithin = True Then
                                            If OrderedList(i - 1).GetType = GetType(RadSplitButton) Then
                                                DelayedFocus(OrderedList(i - 1).content)
                                                e.Handled = True
                                                Exit Sub
                                            Else
                                                DelayedFocus(OrderedList(i - 1))
                                                e.Handled = True
                                                Exit Sub
                                            End If
                                        End If
                                    Else
                                        DelayedFocus(Visits)
                                        e.Handled = True
                                        Exit Sub
                                    End If
                                Next
                            ElseIf e.Key = Key.Tab Then
                                ' Forward scan. Only visible entries receive focus, and a visible
                                ' RadSplitButton gets focus on its Content. A focused last entry
                                ' wraps focus back to the Visits header.
                                For i = 0 To (OrderedList.Count - 1)
                                    If OrderedList(i).isfocused = True Or OrderedList(i).iskeyboardfocuswithin = True Then
                                        If (i + 1) < OrderedList.Count() Then
                                            If OrderedList(i + 1).GetType = GetType(RadSplitButton) AndAlso OrderedList(i + 1).visibility = Visibility.Visible Then
                                                DelayedFocus(OrderedList(i + 1).content)
                                                e.Handled = True
                                                Exit Sub
                                            ElseIf ((i + 1) < (OrderedList.Count() - 1)) AndAlso (OrderedList(i + 1).visibility = Visibility.Visible) Then
                                                'Must check size for doubling of items on focus
                                                DelayedFocus(OrderedList(i + 1))
                                                e.Handled = True
                                                Exit Sub
                                            End If
                                        Else
                                            DelayedFocus(Visits)
                                            e.Handled = True
                                            Exit Sub
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    End If
                Else
                End If
            Else
            End If
        Else
        End If
    End Sub
#End Region
End Class
