' Moves a map element when a thumb is dragged, where the thumb's DataContext is that element, and
' keeps the other thumbs of the same ThumbGroup moving with it. A drag is not applied directly.
' MoveThumb_DragDelta hands the change to ThumbGroup.RaiseMove, and the position changes only in
' the private Move, which is reached through GroupThumbMove when ThumbGroup raises Move. When the
' element is a PlaceableMapItem with a SelectedItem, the wrapper's Canvas position and the
' SelectedItem's InkCanvas position shift by the same offsets, so the two stay in step. The shared
' Move does the same for an element without a thumb, and ResizeThumb calls it to align an item
' before a snapped resize.
Imports System.Windows
Imports System.Windows.Controls

Public Class MoveThumb
    Inherits ValvivioMapThumb

    Public Sub New()
        Cursor = System.Windows.Input.Cursors.SizeAll
        AddHandler DragDelta, AddressOf MoveThumb_DragDelta
        ' Each instance stays subscribed to the group events until DetachGroupedThumbs is raised.
        AddHandler ThumbGroup.Move, AddressOf GroupThumbMove
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    Private Sub GroupThumbMove(ByVal e As MoveEventArgs)
        ' The dragged item arrives with the event, so every subscribed thumb corrects its offset
        ' for that item's rotation rather than for its own item's.
        Move(e.HorizontalChange, e.VerticalChange, e.OriginalItemMoved)
    End Sub

    Private Sub MoveThumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs)
        ' No position changes here; the change travels with the dragged thumb's item to the group.
        ThumbGroup.RaiseMove(e.HorizontalChange, e.VerticalChange, TryCast(Me.DataContext, FrameworkElement))
        ' Marking the event handled stops this DragDelta from bubbling further up the element
        ' tree.
        e.Handled = True
    End Sub

    Private Sub Move(ByVal horizontalChange As Double, ByVal verticalChange As Double, originalItemMoved As FrameworkElement)
        Dim currentItem = TryCast(Me.DataContext, FrameworkElement)

        If SnapToGrid Then
            ' Rounds the drag to whole grid intervals using Math.Round's banker's rounding. With
            ' an interval of 10, a change of 14 becomes 10, 15 becomes 20 and 25 becomes 20. A
            ' change under half an interval becomes 0.
            horizontalChange = Math.Round(horizontalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            verticalChange = Math.Round(verticalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            ' This is an exact type check, so a subclass of PlaceableMapItem skips this alignment
            ' and the SelectedItem update below.
            If currentItem.GetType Is GetType(PlaceableMapItem) AndAlso CType(currentItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
                Dim element = CType(CType(currentItem, PlaceableMapItem).SelectedItem, FrameworkElement)
                Dim currentTopLeft As New Point(Canvas.GetLeft(currentItem), Canvas.GetTop(currentItem))
                Dim currentTopLeft2 As New Point(InkCanvas.GetLeft(element), InkCanvas.GetTop(element))
                Dim optimalTopLeft As New Point(Math.Round(currentTopLeft2.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(currentTopLeft2.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                ' This is the distance from the SelectedItem's top-left to the nearest grid point.
                ' For example, an InkCanvas position of (23, 47) with an interval of 10 gives an
                ' optimal point of (20, 50) and an offset of (3, -3).
                Dim topOffset As Vector = currentTopLeft2 - optimalTopLeft

                InkCanvas.SetLeft(element, optimalTopLeft.X)
                InkCanvas.SetTop(element, optimalTopLeft.Y)

                ' The wrapper shifts by the same amount as the SelectedItem, (-3, +3) in the
                ' example, so both stay aligned after the snap.
                Canvas.SetLeft(currentItem, Canvas.GetLeft(currentItem) - topOffset.X)
                Canvas.SetTop(currentItem, Canvas.GetTop(currentItem) - topOffset.Y)
            End If
        End If
        If Not currentItem Is Nothing Then
            Dim offsets As New Point(horizontalChange, verticalChange)
            ' The rounded change passes through CorrectXYRotation with the originally dragged item
            ' before it is applied.
            offsets = CorrectXYRotation(originalItemMoved, offsets)

            Canvas.SetLeft(currentItem, Canvas.GetLeft(currentItem) + offsets.X)
            Canvas.SetTop(currentItem, Canvas.GetTop(currentItem) + offsets.Y)
            ' The identical offsets go to the SelectedItem, so the wrapper and the element on the
            ' InkCanvas move together.
            If currentItem.GetType Is GetType(PlaceableMapItem) AndAlso CType(currentItem, PlaceableMapItem).SelectedItem IsNot Nothing Then
                Dim element = CType(CType(currentItem, PlaceableMapItem).SelectedItem, FrameworkElement)
                InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + offsets.X)
                InkCanvas.SetTop(element, InkCanvas.GetTop(element) + offsets.Y)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This is the shared form of the move for callers without a thumb. snapToGrid comes from the
    ''' argument, and the rotation correction uses the SelectedItem; it is skipped when there is
    ''' none.
    ''' </summary>
    Public Shared Sub Move(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal snapToGrid As Boolean, item As FrameworkElement)
        Dim element As FrameworkElement = Nothing
        ' The SelectedItem is read before the null check on item further down, so item must not be
        ' Nothing when this runs.
        If item.GetType Is GetType(PlaceableMapItem) AndAlso CType(item, PlaceableMapItem).SelectedItem IsNot Nothing Then
            element = CType(CType(item, PlaceableMapItem).SelectedItem, FrameworkElement)
        End If
        If snapToGrid Then
            horizontalChange = Math.Round(horizontalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            verticalChange = Math.Round(verticalChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            If element IsNot Nothing Then
                Dim currentTopLeft As New Point(Canvas.GetLeft(item), Canvas.GetTop(item))
                Dim currentTopLeft2 As New Point(InkCanvas.GetLeft(element), InkCanvas.GetTop(element))
                Dim optimalTopLeft As New Point(Math.Round(currentTopLeft2.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(currentTopLeft2.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                Dim topOffset As Vector = currentTopLeft2 - optimalTopLeft

                InkCanvas.SetLeft(element, optimalTopLeft.X)
                InkCanvas.SetTop(element, optimalTopLeft.Y)

                Canvas.SetLeft(item, Canvas.GetLeft(item) - topOffset.X)
                Canvas.SetTop(item, Canvas.GetTop(item) - topOffset.Y)
            End If
        End If
        If Not item Is Nothing Then
            Dim offsets As New Point(horizontalChange, verticalChange)
            If element IsNot Nothing Then
                offsets = CorrectXYRotation(element, offsets)
            End If
            Canvas.SetLeft(item, Canvas.GetLeft(item) + offsets.X)
            Canvas.SetTop(item, Canvas.GetTop(item) + offsets.Y)
            If element IsNot Nothing Then
                InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + offsets.X)
                InkCanvas.SetTop(element, InkCanvas.GetTop(element) + offsets.Y)
            End If
        End If
    End Sub

    Private Sub DetachGroupedThumbs()
        ' Removing both subscriptions means this thumb ignores later group moves and later detach
        ' requests.
        RemoveHandler ThumbGroup.Move, AddressOf GroupThumbMove
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class
