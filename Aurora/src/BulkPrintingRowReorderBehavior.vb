' Lets rows of a RadGridView be reordered by dragging, using the Telerik DragDropManager events.
' Setting the attached IsEnabled property fetches the grid's single behavior instance and
' subscribes it to grid-level drag-initialize, feedback and drop events, and to RowLoaded so that
' each data row gets a DragOver handler. A drag puts the selected items and one
' DropIndicationDetails object into the payload. DragOver on a row writes the target position and
' index into that same object, and Drop reads it back to move the items within the grid's
' ItemsSource list. A shared dictionary tracks one instance per grid while the grid is loaded.
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.DragDrop
Imports Telerik.Windows.DragDrop.Behaviors
''' <summary>
''' BulkPrintingRowReorderBehavior is a custom "Behavior" class used to remove the RowDrag behavior that is
''' automatically set inside the GridView
''' </summary>
Friend Class BulkPrintingRowReorderBehavior
#Region "Fields"

    Private _associatedObject As RadGridView

#End Region

#Region "Properties"

    Public Property AssociatedObject() As RadGridView
        Get
            Return Me._associatedObject
        End Get
        Set(ByVal value As RadGridView)
            Me._associatedObject = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Maps each grid to its behavior so that repeated IsEnabled changes and Loaded/Unloaded events
    ''' act on the same instance and its handlers.
    ''' </summary>
    Private Shared instances As New Dictionary(Of RadGridView, BulkPrintingRowReorderBehavior)

#Region "IsEnabled attached behavior"

    ''' <summary>
    ''' Identifies the Behavior.IsEnabled dependency property.
    ''' </summary>
    Public Shared ReadOnly IsEnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsEnabled", _
    GetType(Boolean), GetType(BulkPrintingRowReorderBehavior), New PropertyMetadata(AddressOf OnIsEnabledPropertyChanged))

    ''' <summary>
    ''' CType of an unset attached Boolean gives False, the registered default.
    ''' </summary>
    Public Shared Function GetIsEnabled(ByVal obj As DependencyObject) As Boolean
        Return CType(obj.GetValue(IsEnabledProperty), Boolean)
    End Function

    ''' <summary>
    ''' When the value actually changes, SetValue below fires OnIsEnabledPropertyChanged, which
    ''' calls back into this method once more. Initialize and CleanUp therefore remove each handler
    ''' before adding it, so the second pass leaves a single subscription.
    ''' </summary>
    Public Shared Sub SetIsEnabled(ByVal obj As DependencyObject, ByVal value As Boolean)
        ' TryCast yields Nothing for a non-grid object, and the dictionary lookup then fails, so
        ' the property is only meant for RadGridView targets.
        Dim behavior As BulkPrintingRowReorderBehavior = BulkPrintingRowReorderBehavior.GetAttachedBehavior(TryCast(obj, RadGridView))
        behavior.AssociatedObject = TryCast(obj, RadGridView)

        If value Then
            behavior.Initialize()
        Else
            behavior.CleanUp()
        End If

        obj.SetValue(IsEnabledProperty, value)
    End Sub

    ''' <summary>
    ''' Covers values set from XAML or bindings by routing them through SetIsEnabled; the SetValue
    ''' there sets the same value again, so no further change is raised.
    ''' </summary>
    Public Shared Sub OnIsEnabledPropertyChanged(ByVal dependencyObject As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        BulkPrintingRowReorderBehavior.SetIsEnabled(dependencyObject, CBool(e.NewValue))
    End Sub

#End Region

    ''' <summary>
    ''' Lazily creates one behavior per grid and records the grid as its AssociatedObject.
    ''' </summary>
    Private Shared Function GetAttachedBehavior(ByVal grid As RadGridView) As BulkPrintingRowReorderBehavior
        If instances.ContainsKey(grid) = False Then
            instances(grid) = New BulkPrintingRowReorderBehavior()
            instances(grid).AssociatedObject = grid
        End If

        Return instances(grid)
    End Function

#Region "Methods"

    ''' <summary>
    ''' Initializes the specified object.
    ''' </summary>
    Protected Overridable Sub Initialize()
        ' The Remove-then-Add pairs here keep Initialize idempotent, since it can run twice for
        ' one change and again on later enables.
        RemoveHandler Me.AssociatedObject.RowLoaded, New EventHandler(Of RowLoadedEventArgs)(AddressOf Me.AssociatedObject_RowLoaded)
        AddHandler Me.AssociatedObject.RowLoaded, New EventHandler(Of RowLoadedEventArgs)(AddressOf Me.AssociatedObject_RowLoaded)

        Me.UnsubscribeFromDragDropEvents()
        Me.SubscribeToDragDropEvents()

        RemoveHandler Me.AssociatedObject.Loaded, AddressOf Me.AssociatedObject_Loaded
        AddHandler Me.AssociatedObject.Loaded, AddressOf Me.AssociatedObject_Loaded
        RemoveHandler Me.AssociatedObject.Unloaded, AddressOf Me.AssociatedObject_Unloaded
        AddHandler Me.AssociatedObject.Unloaded, AddressOf Me.AssociatedObject_Unloaded
    End Sub

    ''' <summary>
    ''' Unloaded drops the grid from the dictionary but leaves the handlers attached, so a reload
    ''' puts the same instance back.
    ''' </summary>
    Private Sub AssociatedObject_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        instances(Me.AssociatedObject) = Me
    End Sub

    Private Sub AssociatedObject_Unloaded(ByVal sender As Object, ByVal e As RoutedEventArgs)
        instances.Remove(Me.AssociatedObject)
    End Sub

    Protected Overridable Sub CleanUp()
        RemoveHandler Me.AssociatedObject.RowLoaded, New EventHandler(Of RowLoadedEventArgs)(AddressOf Me.AssociatedObject_RowLoaded)
        Me.UnsubscribeFromDragDropEvents()
        RemoveHandler Me.AssociatedObject.Loaded, AddressOf Me.AssociatedObject_Loaded
        RemoveHandler Me.AssociatedObject.Unloaded, AddressOf Me.AssociatedObject_Unloaded
        instances.Remove(Me.AssociatedObject)
    End Sub

    Private Sub AssociatedObject_RowLoaded(ByVal sender As Object, ByVal e As RowLoadedEventArgs)
        ' Header, new-item and footer rows get no DragOver handler; only ordinary data rows can be
        ' drop targets.
        If Not (TypeOf e.Row Is GridViewHeaderRow = False AndAlso TypeOf e.Row Is GridViewNewRow = False) OrElse TypeOf e.Row Is GridViewFooterRow = True Then
            Return
        End If

        Dim loadedRow As GridViewRow = TryCast(e.Row, GridViewRow)

        Me.InitializeRowDragAndDrop(loadedRow)
    End Sub

    Private Sub InitializeRowDragAndDrop(ByVal row As GridViewRow)
        If row Is Nothing Then
            Return
        End If

        ' RowLoaded can fire again for the same row container, and removing first prevents stacked
        ' DragOver handlers.
        DragDropManager.RemoveDragOverHandler(row, AddressOf OnRowDragOver)
        DragDropManager.AddDragOverHandler(row, AddressOf OnRowDragOver)
    End Sub

    Private Sub SubscribeToDragDropEvents()
        DragDropManager.AddDragInitializeHandler(Me.AssociatedObject, AddressOf OnDragInitialize)
        DragDropManager.AddGiveFeedbackHandler(Me.AssociatedObject, AddressOf OnGiveFeedback)
        DragDropManager.AddDropHandler(Me.AssociatedObject, AddressOf OnDrop)
    End Sub

    Private Sub UnsubscribeFromDragDropEvents()
        DragDropManager.RemoveDragInitializeHandler(Me.AssociatedObject, AddressOf OnDragInitialize)
        DragDropManager.RemoveGiveFeedbackHandler(Me.AssociatedObject, AddressOf OnGiveFeedback)
        DragDropManager.RemoveDropHandler(Me.AssociatedObject, AddressOf OnDrop)
    End Sub

    Private Sub OnDragInitialize(sender As Object, e As DragInitializeEventArgs)
        Dim element As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)

        ' A drag that starts on the row resize grip is left to the resizer instead of starting a
        ' reorder.
        If element Is Nothing OrElse element.Name = "PART_RowResizer" Then
            Return
        End If

        Dim grid As RadGridView = TryCast(sender, RadGridView)

        If grid Is Nothing Then
            Return
        End If

        ' This single details object is shared by reference through the payload, so the values
        ' OnRowDragOver writes are the ones OnDrop reads.
        Dim dropDetails As New DropIndicationDetails()

        Dim selectedItem As Object = grid.SelectedItem
        dropDetails.CurrentDraggedItem = selectedItem
        ' Items are later reinserted in this selection order, one after another.
        dropDetails.CurrentDraggedItems = grid.SelectedItems.ToList()

        Dim payload As IDragPayload = DragDropPayloadManager.GeneratePayload(Nothing)
        payload.SetData("DraggedItem", selectedItem)
        payload.SetData("DropDetails", dropDetails)
        e.Data = payload

        Dim visual As DragVisual = New DragVisual()
        visual.Content = dropDetails
        ' Falls back to Nothing if the grid has no DataTemplate resource under that key.
        visual.ContentTemplate = TryCast(Me.AssociatedObject.Resources("DraggedItemTemplate"), System.Windows.DataTemplate)

        e.DragVisual = visual
        ' Offsetting by the start point keeps the drag visual anchored where the pointer grabbed
        ' the row.
        e.DragVisualOffset = e.RelativeStartPoint
        e.AllowedEffects = DragDropEffects.All
    End Sub

    Private Sub OnGiveFeedback(sender As Object, e As GiveFeedbackEventArgs)
        e.SetCursor(Cursors.Arrow)
        ' Marking the event handled stops the default drag cursors from replacing the arrow.
        e.Handled = True
    End Sub

    Private Sub OnDrop(sender As Object, e As DragEventArgs)
        Dim grid As RadGridView = TryCast(sender, RadGridView)
        Dim draggedItem As Object = DragDropPayloadManager.GetDataFromObject(e.Data, "DraggedItem")
        Dim dropDetails As DropIndicationDetails = TryCast(DragDropPayloadManager.GetDataFromObject(e.Data, "DropDetails"), DropIndicationDetails)

        If dropDetails Is Nothing OrElse draggedItem Is Nothing Then
            Return
        End If

        ' Only Move or All removes the items first; any other non-None effect inserts them without
        ' that removal.
        If e.Effects = DragDropEffects.Move OrElse e.Effects = DragDropEffects.All Then
            If grid IsNot Nothing Then
                Dim dragSource As IList = TryCast(grid.ItemsSource, IList)

                If dragSource IsNot Nothing Then
                    For Each draggedElement In dropDetails.CurrentDraggedItems
                        dragSource.Remove(draggedElement)
                    Next
                End If
            End If
        End If

        If e.Effects <> DragDropEffects.None Then
            Dim dropTarget As IList = TryCast((TryCast(sender, RadGridView)).ItemsSource, IList)
            ' Clamps the index: a negative index becomes 0, and an index past the last item
            ' becomes Count (append). Example: after removing B from A B C D E, four items remain;
            ' DropIndex 4 is greater than 3, so the items are appended.
            Dim modifiedDropIndex As Integer = If(dropDetails.DropIndex < 0, 0, dropDetails.DropIndex)
            modifiedDropIndex = If(dropDetails.DropIndex > dropTarget.Count - 1, dropTarget.Count, modifiedDropIndex)
            Dim insertionIndex As Integer = modifiedDropIndex

            For Each draggedElement In dropDetails.CurrentDraggedItems
                dropTarget.Insert(insertionIndex, draggedElement)
                insertionIndex += 1
            Next

            ' Only when the list is exactly an ObservableCollection of CredentialVM are
            ' OrderNumber values rewritten, as 1-based positions that follow the new order.
            If dropTarget.GetType() Is GetType(ObjectModel.ObservableCollection(Of CredentialVM)) Then
                For i As Integer = 0 To dropTarget.Count - 1
                    Dim Credential = DirectCast(dropTarget(i), CredentialVM)
                    Credential.OrderNumber = i + 1
                Next
            End If
        End If
    End Sub

    Private Sub OnRowDragOver(sender As Object, e As DragEventArgs)
        Dim row As GridViewRow = TryCast(sender, GridViewRow)
        Dim dropDetails As DropIndicationDetails = TryCast(DragDropPayloadManager.GetDataFromObject(e.Data, "DropDetails"), DropIndicationDetails)

        If dropDetails Is Nothing OrElse row Is Nothing Then
            Return
        End If

        dropDetails.CurrentDraggedOverItem = row.DataContext

        ' Hovering over the dragged item itself sets the effect to None, so no index is computed
        ' for that spot.
        If dropDetails.CurrentDraggedItem Is dropDetails.CurrentDraggedOverItem Then
            e.Effects = DragDropEffects.None
            e.Handled = True
        Else
            Dim position As DropPosition = Me.GetDropPositionFromPoint(e.GetPosition(row), row)
            dropDetails.CurrentDropPosition = position

            Dim dragOverIndex As Integer = TryCast(Me.AssociatedObject.Items, IList).IndexOf(row.DataContext)
            Dim dragIndex As Integer = TryCast(Me.AssociatedObject.Items, IList).IndexOf(DragDropPayloadManager.GetDataFromObject(e.Data, "DraggedItem"))

            ' Dropping after the last row stores the last index, which OnDrop's clamp turns into
            ' an append. Example: with five rows, hovering in the lower half of row 4 stores 4.
            If dragOverIndex >= (TryCast(row, GridViewRowItem).GridViewDataControl.Items.Count - 1) AndAlso dropDetails.CurrentDropPosition = DropPosition.After Then
                dropDetails.DropIndex = dragOverIndex
            Else
                ' Removing the dragged items shifts later rows up by one for each dragged item above.
                ' Example: in A B C D E, dragging B (1) before D (3) gives 2, and after removal A
                ' C D E becomes A C B D E.
                Dim removedAbove As Integer = 0
                For Each draggedElement In dropDetails.CurrentDraggedItems
                    Dim draggedElementIndex As Integer = TryCast(Me.AssociatedObject.Items, IList).IndexOf(draggedElement)
                    If draggedElementIndex >= 0 AndAlso draggedElementIndex < dragOverIndex Then
                        removedAbove += 1
                    End If
                Next
                dragOverIndex -= removedAbove
                dropDetails.DropIndex = If(dropDetails.CurrentDropPosition = DropPosition.Before, dragOverIndex, dragOverIndex + 1)
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Determines the DropPosition based on the location where the item is dragged over
    ''' </summary>
    Public Overridable Function GetDropPositionFromPoint(ByVal absoluteMousePosition As Point, ByVal row As GridViewRow) As DropPosition
        If row Is Nothing Then
            Return DropPosition.Inside
        End If

        If absoluteMousePosition.Y < row.ActualHeight / 2 Then
            Return DropPosition.Before
        Else
            Return DropPosition.After
        End If
    End Function
End Class
