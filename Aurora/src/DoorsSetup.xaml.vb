' Code-behind for a WPF control that sets up doors and readers. It highlights the reader rows in a
' Telerik grid that belong to the door selected in a list. It also forces stale IsEnabled bindings
' to re-read their sources, and it filters several CollectionViewSources by panel type or item
' number. Highlighting depends on two cached brushes: the default row foreground, read lazily from
' the first grid row, and the highlight brush, copied from the selected door's expander header.
' Selection changes in the door list and in a reader's door combo box both lead to
' HighlightSelectedDoorReaders, and filter views are refreshed when the data context or visibility
' changes.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports Telerik.Windows.Controls.GridView

Public Class DoorsSetup
    'this field will help track the foreground highlight color
    Private theForegroundHighlightColor As SolidColorBrush
    'this property will help track the row color for rows that have no highlight applied to them
    Private _gridViewRowColor As SolidColorBrush
    ''' <summary>
    ''' Lazily caches the Foreground of the grid's row 0 as the normal row color. If index 0 has no
    ''' generated container yet (an empty or unrealized grid), it returns Nothing and tries again on
    ''' the next call. Once set, it is never re-read.
    ''' </summary>
    Private ReadOnly Property gridViewRowColor() As SolidColorBrush
        Get
            If _gridViewRowColor Is Nothing Then
                'set the row color
                Dim row As DependencyObject = DoorReaderAssignmentGrid.ItemContainerGenerator.ContainerFromIndex(0)
                If Not row Is Nothing Then
                    _gridViewRowColor = CType(CType(row, GridViewRow).Foreground, SolidColorBrush)
                End If
            End If
            Return _gridViewRowColor
        End Get
    End Property

    Private Sub DoorsSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'This forces the user control bindings to be resolved for GridView rows, as some 
        'dependency objects (like adding readers) cause the bindings to disconnect/break from what 
        'was setup earlier.
        'ComboBoxes, CheckBoxes, TextBoxes, etc. are affected.  DataGrids, ListViews and TreeViews
        'typically are not affected, although this could change in future releases/builds.
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Makes IsEnabled bindings re-read their sources for each realized grid row, the two
    ''' anti-passback controls, and the DoorsDockPanel inside each realized door item's tab control.
    ''' Items whose containers are not generated (virtualized) give Nothing from ContainerFromItem
    ''' and are skipped.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        Dim rowItems As IEnumerable = TryCast(DoorReaderAssignmentGrid.ItemsSource, IEnumerable)
        If rowItems IsNot Nothing Then
            For Each o As Object In rowItems
                Dim gvr As GridViewRow = TryCast(DoorReaderAssignmentGrid.ItemContainerGenerator.ContainerFromItem(o), GridViewRow)
                If gvr IsNot Nothing Then
                    gvr.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        'NOTE: This is needed for the ACU setup
        AntiPassbackModeComboBox.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        AntiPassbackDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        For Each item As Door In DoorListing.Items
            Dim lbi As ListBoxItem = CType(DoorListing.ItemContainerGenerator.ContainerFromItem(item), ListBoxItem)
            If lbi IsNot Nothing Then
                Dim tb As TabControl = HelperFunctions.FindChildByName(Of TabControl)(lbi, "DoorTabControl")
                If tb IsNot Nothing Then
                    ' LogicalTreeHelper searches the tab control's logical tree by name, so the
                    ' panel is found even on tabs that have not been rendered.
                    Dim doorsDockPanel As DockPanel = CType(LogicalTreeHelper.FindLogicalNode(tb, "DoorsDockPanel"), DockPanel)
                    If doorsDockPanel IsNot Nothing Then
                        doorsDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Acts only when the selection is a Door. The reader is moved only if it already has a door
    ''' and that door differs from the new one; a reader with no assigned door is not changed here.
    ''' </summary>
    Private Sub ComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim theComboBox As Telerik.Windows.Controls.RadComboBox = CType(sender, Telerik.Windows.Controls.RadComboBox)

        If TypeOf theComboBox.SelectedItem Is Door Then
            Dim addedDoor As Door = CType(theComboBox.SelectedItem, Door)
            Dim thisReader As Reader = CType(theComboBox.DataContext, Reader)
            Dim removedDoor As Door = thisReader.AssignedDoor

            ' Remove door if already assigned (moving door to another door on the Reader Setup screen)
            If removedDoor IsNot Nothing Then
                If Not removedDoor = addedDoor Then thisReader.AssignedDoor = addedDoor
            End If

            ' Re-highlights so the row colors follow the changed assignment.
            HighlightSelectedDoorReaders()
        End If
    End Sub

    Private Sub CheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        ' sender is an untyped Object, so parent.parent.column.name is resolved at run time; it
        ' expects the checkbox to sit two levels inside a grid cell whose column is named
        ' AntiPassbackCheckBox.
        If sender.parent.parent IsNot Nothing Then
            If sender.parent.parent.column.name = "AntiPassbackCheckBox" Then
                Dim theCheckBox As CheckBox = sender
                Dim thisReader As Reader = theCheckBox.DataContext
                ' IsChecked.Value needs a non-null checked state.
                thisReader.AntiPassback = theCheckBox.IsChecked.Value
            End If
        End If

        ' Runs for every checkbox that uses this handler, not only the anti-passback column.
        AntiPassbackSettingsSection.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

    End Sub

    Private Sub ClearGroupRange_Click(sender As Object, e As RoutedEventArgs)
        ' Does nothing unless the DataContext is an ACUViewModel.
        Dim vm As ACUViewModel = TryCast(Me.DataContext, ACUViewModel)
        If vm IsNot Nothing Then
            vm.ACU.AntiPassbackSettings.ExecutiveGroups.Clear()
        End If
    End Sub

    Private Sub DoorListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from selectors nested in the item templates, such as combo
        ' boxes; comparing Source keeps only the list's own selection changes.
        If Object.Equals(e.Source, DoorListing) Then
            HighlightSelectedDoorReaders()
        End If
    End Sub

    ''' <summary>
    ''' Example: a selected door with readers R1 and R3 first resets every realized row to the
    ''' default brush, then paints the R1 and R3 rows with the highlight brush. With no door
    ''' selected, theDoor and its container are Nothing, so only the reset runs.
    ''' </summary>
    Private Sub HighlightSelectedDoorReaders()
        Dim theDoor As Door = CType(DoorListing.SelectedItem, Door)
        Dim highlightedListBoxItem As ListBoxItem = CType(DoorListing.ItemContainerGenerator.ContainerFromItem(theDoor), ListBoxItem)

        'Reset the foreground of the previous row
        For i As Integer = 0 To DoorReaderAssignmentGrid.Items.Count - 1
            Dim row As DependencyObject = DoorReaderAssignmentGrid.ItemContainerGenerator.ContainerFromIndex(i)
            If Not row Is Nothing Then
                CType(row, GridViewRow).Foreground = gridViewRowColor
            End If
        Next

        If highlightedListBoxItem IsNot Nothing Then
            ' Refreshes the highlight brush before painting, so the rows match the header's
            ' current color.
            Me.SetForegroundHighlight(highlightedListBoxItem)

            'Set foreground for new row(s)
            If theDoor.AssignedReaders IsNot Nothing Then
                For Each r As Reader In theDoor.AssignedReaders
                    Dim row As GridViewRow = CType(DoorReaderAssignmentGrid.ItemContainerGenerator.ContainerFromItem(r), GridViewRow)
                    If Not row Is Nothing Then
                        row.Foreground = theForegroundHighlightColor
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Walks from the list item to its first ContentPresenter, then to DoorExpander and its header
    ''' TextBlock, and reads that text's foreground. The cached highlight is replaced when none is
    ''' cached yet, or when the header color differs from both the default row color and the current
    ''' highlight. Example: with a cached blue and a default black, a red header makes red the
    ''' highlight, and a black header leaves blue.
    ''' </summary>
    Private Sub SetForegroundHighlight(ByVal lbItem As ListBoxItem)
        Dim presenter As ContentPresenter = FindVisualChild(Of ContentPresenter)(lbItem)
        Dim contentTemplate As DataTemplate = presenter.ContentTemplate
        Dim expander As Expander = CType(contentTemplate.FindName("DoorExpander", presenter), Expander)
        Dim expanderHeader As TextBlock = CType(expander.Header.FindName("DoorExpanderHeader"), TextBlock)
        Dim currentRowForeground As SolidColorBrush = CType(expanderHeader.Foreground, SolidColorBrush)

        If theForegroundHighlightColor Is Nothing OrElse (gridViewRowColor.Color <> currentRowForeground.Color AndAlso currentRowForeground.Color <> theForegroundHighlightColor.Color) Then
            theForegroundHighlightColor = currentRowForeground
        End If
    End Sub

    ''' <summary>
    ''' Depth-first, pre-order search that returns the first descendant of the requested type in
    ''' child order, or Nothing if there is none. obj itself is not tested.
    ''' </summary>
    Private Function FindVisualChild(Of childItem As DependencyObject)(ByVal obj As DependencyObject) As childItem
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1 Step 1
            Dim child As DependencyObject = VisualTreeHelper.GetChild(obj, i)
            If Not child Is Nothing AndAlso TypeOf child Is childItem Then
                Return CType(child, childItem)
            Else
                Dim childOfChild As childItem = FindVisualChild(Of childItem)(child)
                If Not childOfChild Is Nothing Then
                    Return childOfChild
                End If
            End If
        Next
        Return Nothing
    End Function

    Private Sub CollectionViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        ' Keeps auxiliary outputs numbered below 9: number 8 passes and 9 is rejected.
        If (CType(e.Item, AuxiliaryOutput)).Number < 9 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' On Advanced and AdvancedMK2 panels, only ExecutiveAllGroups and SimpleApb are offered; other
    ''' panel types show every mode. Without an ACUViewModel, Accepted is left at its default.
    ''' </summary>
    Private Sub AntiPassbackModes_Filter(sender As Object, e As FilterEventArgs)
        Dim vm As ACUViewModel = TryCast(Me.DataContext, ACUViewModel)
        If vm IsNot Nothing Then
            Select Case vm.Panel.PanelType
                Case Enums.PanelType.Advanced, Enums.PanelType.AdvancedMK2
                    Select Case CType(e.Item, Enums.AntiPassbackMode)
                        Case Enums.AntiPassbackMode.ExecutiveAllGroups, Enums.AntiPassbackMode.SimpleApb
                            e.Accepted = True
                        Case Else
                            e.Accepted = False
                    End Select
                Case Else
                    e.Accepted = True
            End Select
        End If
    End Sub

    Private Sub AntiPassbackSettingsSection_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles AntiPassbackSettingsSection.DataContextChanged
        ' The view does not watch the panel type, so it must be refreshed to re-run
        ' AntiPassbackModes_Filter against the new context.
        CType(sender.FindResource("AntiPassbackModesCVS"), CollectionViewSource).View.Refresh()
        AntiPassbackSettingsSection.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Hides the Egress and Output operation modes on Advanced and AdvancedMK2 panels; other panel
    ''' types keep every mode.
    ''' </summary>
    Private Sub OperationMode_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Dim vm As ACUViewModel = TryCast(Me.DataContext, ACUViewModel)
        If vm IsNot Nothing Then
            Select Case vm.Panel.PanelType
                Case Enums.PanelType.Advanced, Enums.PanelType.AdvancedMK2
                    Select Case CType(e.Item, Enums.DoorOperationMode)
                        Case Enums.DoorOperationMode.Egress, Enums.DoorOperationMode.Output
                            e.Accepted = False 'not (yet) supported modes
                        Case Else
                            e.Accepted = True
                    End Select
                Case Else
                    e.Accepted = True
            End Select
        End If
    End Sub

    Private Sub Group255MaxCollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        ' Keeps groups up to 255 inclusive: number 255 passes and 256 is rejected.
        If (CType(e.Item, Group)).Number <= 255 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub DoorsSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Re-runs OperationMode_Filter, because the allowed modes depend on the new context's
        ' panel type.
        CType(sender.FindResource("OperationModeCVS"), CollectionViewSource).View.Refresh()
    End Sub

    Private Sub AntiPassbackSettingsSection_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        ' Repeats the DataContextChanged refresh so the mode list and enabled state are current
        ' whenever the section is shown or hidden.
        CType(sender.FindResource("AntiPassbackModesCVS"), CollectionViewSource).View.Refresh()
        AntiPassbackSettingsSection.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub ClearFPIGroupRange_Click(sender As Object, e As RoutedEventArgs)
        ' sender is late-bound; only the Door behind the clicked button has its FPI group range
        ' cleared.
        Dim dr As Door = TryCast(sender.DataContext, Door)
        If dr IsNot Nothing Then
            dr.FPIGroupRange.Clear()
        End If
    End Sub

    Private Sub FirmwareInformation(sender As Object, e As RoutedEventArgs)
        ' Opens a topic in the compiled help file with no owner window.
        System.Windows.Forms.Help.ShowHelp(Nothing, "AuroraClient.chm", System.Windows.Forms.HelpNavigator.Topic, "New_Firmware.htm")
    End Sub

End Class
