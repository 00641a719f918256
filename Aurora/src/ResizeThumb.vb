' Resizes a map element from a thumb on one of its edges or corners; the thumb's
' HorizontalAlignment and VerticalAlignment say which side moves. A drag goes to
' ThumbGroup.RaiseResize together with the dragged thumb's alignments. Each thumb subscribed to
' ThumbGroup.Resize receives it in GroupThumbResize, and only a thumb with matching alignments
' acts on it. Resize then clamps the change against the minimum size, optionally snaps it to the
' grid, and optionally keeps the aspect ratio. After that it shifts the Canvas position so the
' opposite side stays put under rotation, and it sets the new size, handling a PlaceableMapItem's
' SelectedItem on the InkCanvas first. ResizeElement runs the same steps for a bare element
' through a temporary PlaceableMapItem.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

Public Class ResizeThumb
    Inherits ValvivioMapThumb

    Public Sub New()
        AddHandler ThumbGroup.Resize, AddressOf GroupThumbResize
        ' The thumb stays subscribed until DetachGroupedThumbs is raised.
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    Private Sub GroupThumbResize(ByVal e As ResizeEventArgs)
        Resize(e.HorizontalChange, e.VerticalChange, e.HorizontalAlignment, e.VerticalAlignment)
    End Sub

    Private Sub ResizeThumb_DragDelta(ByVal sender As Object, ByVal e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles MyBase.DragDelta
        ' The thumb passes its own alignments so the receiving thumbs can tell which edge or
        ' corner was dragged.
        ThumbGroup.RaiseResize(e.HorizontalChange, e.VerticalChange, HorizontalAlignment, VerticalAlignment)
        e.Handled = True
    End Sub

    Private Sub Resize(ByVal deltaWidth As Double, ByVal deltaHeight As Double, ByVal halign As HorizontalAlignment, ByVal valign As VerticalAlignment)
        ' Every subscribed thumb gets every resize, and this test lets only a thumb on the same
        ' edge or corner as the dragged one apply it.
        If Me.VerticalAlignment = valign And Me.HorizontalAlignment = halign Then
            Dim itemToResize = TryCast(Me.DataContext, FrameworkElement)
            If SnapToGrid Then
                ' A zero move with snapping on only aligns the SelectedItem's top-left to the
                ' grid, so the snapped size below is measured from a grid-aligned corner.
                MoveThumb.Move(0, 0, SnapToGrid, itemToResize)
            End If
            If Not itemToResize Is Nothing Then
                Dim linearHeightChange As Double = 0
                Dim linearWidthChange As Double = 0
                ' The angle goes to Math.Sin and Math.Cos below, which read it as radians.
                Dim angle = RetrieveRotationAngle(itemToResize)
                Dim renderTransformOrigin = itemToResize.RenderTransformOrigin

                'Vertical alignment of thumb
                Select Case valign
                    Case VerticalAlignment.Bottom
                        ' A positive linear change shrinks the item and a negative one grows it,
                        ' since the new size is the actual size minus the change. For the bottom
                        ' thumb the drag sign is flipped. The shrink is capped so the height stays
                        ' at or above MinHeight, with an infinite MinHeight counted as 0. For
                        ' example, height 100, MinHeight 80 and an upward drag of 30 give min(30,
                        ' 20) = 20, which leaves a height of 80. Growth is not capped.
                        linearHeightChange = Math.Min(-deltaHeight, itemToResize.ActualHeight - (If(Double.IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
                    Case VerticalAlignment.Top
                        ' For the top thumb, a downward drag (a positive deltaHeight) shrinks the
                        ' item, so the sign is not flipped.
                        linearHeightChange = Math.Min(deltaHeight, itemToResize.ActualHeight - (If(Double.IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
                End Select

                'Horizontal alignment of thumb
                Select Case halign
                    Case HorizontalAlignment.Left
                        ' A drag to the right shrinks the item from a left thumb but grows it from
                        ' a right thumb, because the right case flips the sign.
                        linearWidthChange = Math.Min(deltaWidth, itemToResize.ActualWidth - (If(Double.IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
                    Case HorizontalAlignment.Right
                        linearWidthChange = Math.Min(-deltaWidth, itemToResize.ActualWidth - (If(Double.IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
                End Select

                ' Alignments not matched above, such as Stretch or Center, leave that change at 0,
                ' so an edge thumb alters only one dimension.
                Dim newWidth As Double
                Dim newHeight As Double

                'Correct Change in dimentions to multiple of grid interval if snapTo Grid is true
                If SnapToGrid Then
                    ' The changes are rounded to whole grid intervals with banker's rounding, as
                    ' in MoveThumb.
                    linearWidthChange = Math.Round(linearWidthChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    linearHeightChange = Math.Round(linearHeightChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

                    If itemToResize.GetType Is GetType(PlaceableMapItem) AndAlso CType(itemToResize, PlaceableMapItem).SelectedItem IsNot Nothing Then
                        Dim element = CType(CType(itemToResize, PlaceableMapItem).SelectedItem, FrameworkElement)
                        Dim top = 0.0
                        Dim left = 0.0
                        If valign = VerticalAlignment.Bottom Then
                            top = element.ActualHeight
                        End If
                        If halign = HorizontalAlignment.Right Then
                            left = element.ActualWidth
                        End If
                        ' For a bottom or right thumb the point moves by the SelectedItem's height
                        ' or width onto the dragged edge. For top and left thumbs those offsets
                        ' stay 0, so the point is the top-left corner.
                        Dim currentBottomRight As New Point(InkCanvas.GetLeft(element) + left, InkCanvas.GetTop(element) + top)
                        Dim optimalBottomRight As New Point(Math.Round(currentBottomRight.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue, Math.Round(currentBottomRight.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                        Dim bottomOffset As Vector = currentBottomRight - optimalBottomRight
                        ' Adding the distance to the nearest grid line puts the dragged edge on
                        ' the grid. For example, left 20, width 97 and a right thumb give an edge
                        ' at 117 and a nearest line at 120, so the offset is -3, the width change
                        ' drops by 3, and the element grows 3 more.
                        linearWidthChange = linearWidthChange + bottomOffset.X
                        linearHeightChange = linearHeightChange + bottomOffset.Y
                    End If
                End If
                ' These sizes only feed the ratio check. The sizes actually applied are recomputed
                ' later from each element's ActualWidth and ActualHeight.
                newWidth = itemToResize.ActualWidth - linearWidthChange
                newHeight = itemToResize.ActualHeight - linearHeightChange


                'maintain ratio between height and width if ctrl key is down or if item being resized is an AuroraDeviceStatus or a PersonImage
                If (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) OrElse
               (TypeOf itemToResize Is PlaceableMapItem AndAlso CType(itemToResize, PlaceableMapItem).SelectedItem IsNot Nothing AndAlso CType(itemToResize, PlaceableMapItem).SelectedItem.GetType.IsSubclassOf(GetType(AuroraDeviceStatus))) _
                OrElse (TypeOf itemToResize Is PlaceableMapItem AndAlso TypeOf (CType(itemToResize, PlaceableMapItem).SelectedItem) Is PersonImage) Then
                    ' This block is reached when either Ctrl key is down, when the SelectedItem's
                    ' type derives from AuroraDeviceStatus (IsSubclassOf is false for
                    ' AuroraDeviceStatus itself), or when it is a PersonImage. itemRatio is height
                    ' over width of the current size, and changeRatio is the same for the proposed
                    ' size.
                    Dim itemRatio As Double = itemToResize.ActualHeight / itemToResize.ActualWidth
                    Dim changeRatio As Double = newHeight / newWidth
                    'Only Scale on one change of width or height

                    If Not valign = VerticalAlignment.Stretch And Not halign = HorizontalAlignment.Stretch Then
                        'itemBeing resized can only be resized from either the height or width not both.
                        'Determine what dimention is decreasing and which one is not
                        If itemRatio < changeRatio Then
                            ' At a corner, when the proposed shape is relatively taller than the
                            ' item, the width change is derived from the height change.
                            linearWidthChange = linearHeightChange / itemRatio
                        Else
                            ' Otherwise the width change drives the height change. For example,
                            ' 100 wide and 50 high (itemRatio 0.5) with changes of 20 and 20
                            ' proposes 80 x 30, so changeRatio is 0.375. The height change then
                            ' becomes 20 x 0.5 = 10, giving 80 x 40.
                            linearHeightChange = linearWidthChange * itemRatio
                        End If

                    ElseIf changeRatio < itemRatio And Not linearHeightChange = 0 Or (changeRatio > itemRatio And linearWidthChange = 0) Then
                        ' VB's And binds tighter than Or, so this branch runs when the height
                        ' changed and the proposed shape is flatter, or when the width did not
                        ' change and the shape is taller. For example, a 100 x 50 item whose
                        ' bottom thumb shrinks it by 10 proposes 100 x 40, so changeRatio is 0.4.
                        ' The width becomes 40 / 0.5 = 80 and its change 20.
                        newWidth = newHeight / itemRatio
                        linearWidthChange = itemToResize.ActualWidth - newWidth
                    Else
                        ' In all other edge cases the height follows the width at the item's
                        ' ratio.
                        newHeight = newWidth * itemRatio
                        linearHeightChange = itemToResize.ActualHeight - newHeight
                    End If
                End If


                ' This is again an exact type check. The SelectedItem is moved and resized first,
                ' using the wrapper's rotation angle but its own RenderTransformOrigin.
                If itemToResize.GetType Is GetType(PlaceableMapItem) AndAlso CType(itemToResize, PlaceableMapItem).SelectedItem IsNot Nothing Then
                    Dim element = CType(CType(itemToResize, PlaceableMapItem).SelectedItem, FrameworkElement)

                    Dim renderTransformOrigin2 = element.RenderTransformOrigin

                    'place on top left corner
                    ' if thumb is vertical aligned to bottom from "bottomCenter"
                    Select Case valign
                        Case VerticalAlignment.Bottom
                            ' With angle 0 both bottom terms are 0, so the top-left stays put and
                            ' the height changes at the bottom. Under rotation both terms scale
                            ' with RenderTransformOrigin.Y times the height change.
                            InkCanvas.SetTop(element, InkCanvas.GetTop(element) + renderTransformOrigin2.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                            InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) - linearHeightChange * renderTransformOrigin2.Y * Math.Sin(-angle))
                        Case VerticalAlignment.Top
                            ' For the top thumb at angle 0, the top moves down by the full change
                            ' (cos 0 = 1) and the origin term is 0, so the bottom edge stays.
                            ' Shrinking by 10 moves the top down 10.
                            InkCanvas.SetTop(element, InkCanvas.GetTop(element) + (linearHeightChange * Math.Cos(-angle)) + renderTransformOrigin2.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                            InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearHeightChange * Math.Sin(-angle) - renderTransformOrigin2.Y * linearHeightChange * Math.Sin(-angle))
                    End Select

                    'if thumb is horizontally aligned to the left or right

                    Select Case halign
                        Case HorizontalAlignment.Left
                            InkCanvas.SetTop(element, InkCanvas.GetTop(element) + linearWidthChange * Math.Sin(angle) - renderTransformOrigin2.X * linearWidthChange * Math.Sin(angle))
                            ' For the left thumb at angle 0, the left moves right by the full
                            ' width change and the top is unchanged, so the right edge stays.
                            InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearWidthChange * Math.Cos(angle) + renderTransformOrigin2.X * linearWidthChange * (1 - Math.Cos(angle)))
                        Case HorizontalAlignment.Right
                            ' For the right thumb at angle 0, neither term moves the element, so
                            ' the left edge stays while the width changes.
                            InkCanvas.SetTop(element, InkCanvas.GetTop(element) - renderTransformOrigin2.X * linearWidthChange * Math.Sin(angle))
                            InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearWidthChange * renderTransformOrigin2.X * (1 - Math.Cos(angle)))
                    End Select

                    ' Recomputing from the element's own size means the element and the wrapper
                    ' each change by the same linear amounts, even if their sizes differ.
                    newWidth = element.ActualWidth - linearWidthChange
                    newHeight = element.ActualHeight - linearHeightChange
                    ' Max keeps the size at or above MinWidth, with an infinite MinWidth counted
                    ' as 0, so a negative result is never assigned. An infinite result is replaced
                    ' by MinWidth.
                    element.Width = Math.Max(If(Double.IsInfinity(element.MinWidth), 0, element.MinWidth), If(Double.IsInfinity(newWidth), element.MinWidth, newWidth))
                    element.Height = Math.Max(If(Double.IsInfinity(element.MinHeight), 0, element.MinHeight), If(Double.IsInfinity(newHeight), element.MinHeight, newHeight))
                End If

                'place on top left corner
                ' if thumb is vertical aligned to bottom from "bottomCenter"
                Select Case valign
                    ' The wrapper gets the same position corrections as the SelectedItem, using
                    ' its own RenderTransformOrigin.
                    Case VerticalAlignment.Bottom
                        Canvas.SetTop(itemToResize, Canvas.GetTop(itemToResize) + renderTransformOrigin.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                        Canvas.SetLeft(itemToResize, Canvas.GetLeft(itemToResize) - linearHeightChange * renderTransformOrigin.Y * Math.Sin(-angle))
                    Case VerticalAlignment.Top
                        Canvas.SetTop(itemToResize, Canvas.GetTop(itemToResize) + (linearHeightChange * Math.Cos(-angle)) + renderTransformOrigin.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                        Canvas.SetLeft(itemToResize, Canvas.GetLeft(itemToResize) + linearHeightChange * Math.Sin(-angle) - renderTransformOrigin.Y * linearHeightChange * Math.Sin(-angle))
                End Select

                'if thumb is horizontally aligned to the left or right

                Select Case halign
                    Case HorizontalAlignment.Left
                        Canvas.SetTop(itemToResize, Canvas.GetTop(itemToResize) + linearWidthChange * Math.Sin(angle) - renderTransformOrigin.X * linearWidthChange * Math.Sin(angle))
                        Canvas.SetLeft(itemToResize, Canvas.GetLeft(itemToResize) + linearWidthChange * Math.Cos(angle) + renderTransformOrigin.X * linearWidthChange * (1 - Math.Cos(angle)))
                    Case HorizontalAlignment.Right
                        Canvas.SetTop(itemToResize, Canvas.GetTop(itemToResize) - renderTransformOrigin.X * linearWidthChange * Math.Sin(angle))
                        Canvas.SetLeft(itemToResize, Canvas.GetLeft(itemToResize) + linearWidthChange * renderTransformOrigin.X * (1 - Math.Cos(angle)))
                End Select
                ' The sizes are recomputed from the wrapper's actual size and then clamped as for
                ' the element.
                newWidth = itemToResize.ActualWidth - linearWidthChange
                newHeight = itemToResize.ActualHeight - linearHeightChange
                itemToResize.Width = Math.Max(If(Double.IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth), If(Double.IsInfinity(newWidth), itemToResize.MinWidth, newWidth))
                itemToResize.Height = Math.Max(If(Double.IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight), If(Double.IsInfinity(newHeight), itemToResize.MinHeight, newHeight))
            End If
        End If
    End Sub

    Private Sub DetachGroupedThumbs()
        ' Removing both subscriptions stops this thumb from reacting to later resizes and detach
        ' requests.
        RemoveHandler ThumbGroup.Resize, AddressOf GroupThumbResize
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Resizes an element on an InkCanvas without a thumb by wrapping it in a temporary
    ''' PlaceableMapItem, so the same geometry applies. It differs from Resize in several ways.
    ''' Snapping only rounds the changes, with no aligning move first and no edge-to-grid
    ''' correction. The ratio check sees sizes computed before rounding. The wrapper's own Width and
    ''' Height are never set from the result.
    ''' </summary>
    Public Shared Sub ResizeElement(ByVal itemToResize As FrameworkElement, ByVal snapToGrid As Boolean, currentInkCanvas As InkCanvas, ByVal deltaWidth As Double, ByVal deltaHeight As Double, ByVal halign As HorizontalAlignment, ByVal valign As VerticalAlignment)
        Dim itemToResize2 As New PlaceableMapItem
        ' UpdateLayout runs first so ActualWidth and ActualHeight reflect pending changes before
        ' they are copied and used.
        itemToResize.UpdateLayout()
        itemToResize2.SelectedItemParent = currentInkCanvas
        itemToResize2.SelectedItem = itemToResize
        ' The wrapper takes the element's current size so its geometry matches the element.
        itemToResize2.Height = itemToResize.ActualHeight
        itemToResize2.Width = itemToResize.ActualWidth
        If Not itemToResize2 Is Nothing Then
            Dim linearHeightChange As Double = 0
            Dim linearWidthChange As Double = 0
            ' The angle and origin come from the new wrapper, not from the element passed in.
            Dim angle = RetrieveRotationAngle(itemToResize2)
            Dim renderTransformOrigin = itemToResize2.RenderTransformOrigin

            'Vertical alignment of thumb
            Select Case valign
                Case VerticalAlignment.Bottom
                    ' Clamping against MinHeight and MinWidth works exactly as in Resize.
                    linearHeightChange = Math.Min(-deltaHeight, itemToResize.ActualHeight - (If(Double.IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
                Case VerticalAlignment.Top
                    linearHeightChange = Math.Min(deltaHeight, itemToResize.ActualHeight - (If(Double.IsInfinity(itemToResize.MinHeight), 0, itemToResize.MinHeight)))
            End Select

            'Horizontal alignment of thumb
            Select Case halign
                Case HorizontalAlignment.Left
                    linearWidthChange = Math.Min(deltaWidth, itemToResize.ActualWidth - (If(Double.IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
                Case HorizontalAlignment.Right
                    linearWidthChange = Math.Min(-deltaWidth, itemToResize.ActualWidth - (If(Double.IsInfinity(itemToResize.MinWidth), 0, itemToResize.MinWidth)))
            End Select

            Dim newWidth As Double
            Dim newHeight As Double

            ' These proposed sizes are taken before snapping, so the ratio test below uses
            ' unrounded values.
            newWidth = itemToResize.ActualWidth - linearWidthChange
            newHeight = itemToResize.ActualHeight - linearHeightChange

            'Correct Change in dimentions to multiple of grid interval if snapTo Grid is true
            If snapToGrid Then
                linearWidthChange = Math.Round(linearWidthChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                linearHeightChange = Math.Round(linearHeightChange / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            'maintain ratio between height and width if ctrl key is down or if item being resized is an AuroraDeviceStatus or a PersonImage
            If (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) OrElse
            (TypeOf itemToResize2 Is PlaceableMapItem AndAlso itemToResize2.SelectedItem IsNot Nothing AndAlso itemToResize2.SelectedItem.GetType.IsSubclassOf(GetType(AuroraDeviceStatus))) _
            OrElse TypeOf (itemToResize2.SelectedItem) Is PersonImage Then
                ' itemRatio comes from the element's own actual size.
                Dim itemRatio As Double = itemToResize.ActualHeight / itemToResize.ActualWidth
                Dim changeRatio As Double = newHeight / newWidth
                'Only Scale on one change of width or height

                If Not valign = VerticalAlignment.Stretch And Not halign = HorizontalAlignment.Stretch Then
                    'itemBeing resized can only be resized from either the height or width not both.
                    'Determine what dimention is decreasing and which one is not
                    If itemRatio < changeRatio Then
                        linearWidthChange = linearHeightChange / itemRatio
                    Else
                        linearHeightChange = linearWidthChange * itemRatio
                    End If

                ElseIf changeRatio < itemRatio And Not linearHeightChange = 0 Or (changeRatio > itemRatio And linearWidthChange = 0) Then
                    newWidth = newHeight / itemRatio
                    linearWidthChange = itemToResize.ActualWidth - newWidth
                Else
                    newHeight = newWidth * itemRatio
                    linearHeightChange = itemToResize.ActualHeight - newHeight
                End If
            End If


            ' The element is repositioned and resized here with the same formulas as in Resize.
            If itemToResize2.GetType Is GetType(PlaceableMapItem) AndAlso itemToResize2.SelectedItem IsNot Nothing Then
                Dim element = CType(itemToResize2.SelectedItem, FrameworkElement)

                Dim renderTransformOrigin2 = element.RenderTransformOrigin

                'place on top left corner
                ' if thumb is vertical aligned to bottom from "bottomCenter"
                Select Case valign
                    Case VerticalAlignment.Bottom
                        InkCanvas.SetTop(element, InkCanvas.GetTop(element) + renderTransformOrigin2.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                        InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) - linearHeightChange * renderTransformOrigin2.Y * Math.Sin(-angle))
                    Case VerticalAlignment.Top
                        InkCanvas.SetTop(element, InkCanvas.GetTop(element) + (linearHeightChange * Math.Cos(-angle)) + renderTransformOrigin2.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                        InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearHeightChange * Math.Sin(-angle) - renderTransformOrigin2.Y * linearHeightChange * Math.Sin(-angle))
                End Select

                'if thumb is horizontally aligned to the left or right

                Select Case halign
                    Case HorizontalAlignment.Left
                        InkCanvas.SetTop(element, InkCanvas.GetTop(element) + linearWidthChange * Math.Sin(angle) - renderTransformOrigin2.X * linearWidthChange * Math.Sin(angle))
                        InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearWidthChange * Math.Cos(angle) + renderTransformOrigin2.X * linearWidthChange * (1 - Math.Cos(angle)))
                    Case HorizontalAlignment.Right
                        InkCanvas.SetTop(element, InkCanvas.GetTop(element) - renderTransformOrigin2.X * linearWidthChange * Math.Sin(angle))
                        InkCanvas.SetLeft(element, InkCanvas.GetLeft(element) + linearWidthChange * renderTransformOrigin2.X * (1 - Math.Cos(angle)))
                End Select

                newWidth = element.ActualWidth - linearWidthChange
                newHeight = element.ActualHeight - linearHeightChange
                element.Width = Math.Max(If(Double.IsInfinity(element.MinWidth), 0, element.MinWidth), If(Double.IsInfinity(newWidth), element.MinWidth, newWidth))
                element.Height = Math.Max(If(Double.IsInfinity(element.MinHeight), 0, element.MinHeight), If(Double.IsInfinity(newHeight), element.MinHeight, newHeight))
            End If

            'place on top left corner
            ' if thumb is vertical aligned to bottom from "bottomCenter"
            Select Case valign
                Case VerticalAlignment.Bottom
                    ' The wrapper's Canvas position receives the same rotation-aware corrections.
                    Canvas.SetTop(itemToResize2, Canvas.GetTop(itemToResize2) + renderTransformOrigin.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                    Canvas.SetLeft(itemToResize2, Canvas.GetLeft(itemToResize2) - linearHeightChange * renderTransformOrigin.Y * Math.Sin(-angle))
                Case VerticalAlignment.Top
                    Canvas.SetTop(itemToResize2, Canvas.GetTop(itemToResize2) + (linearHeightChange * Math.Cos(-angle)) + renderTransformOrigin.Y * (linearHeightChange) * (1 - Math.Cos(-angle)))
                    Canvas.SetLeft(itemToResize2, Canvas.GetLeft(itemToResize2) + linearHeightChange * Math.Sin(-angle) - renderTransformOrigin.Y * linearHeightChange * Math.Sin(-angle))
            End Select

            'if thumb is horizontally aligned to the left or right

            Select Case halign
                Case HorizontalAlignment.Left
                    Canvas.SetTop(itemToResize2, Canvas.GetTop(itemToResize2) + linearWidthChange * Math.Sin(angle) - renderTransformOrigin.X * linearWidthChange * Math.Sin(angle))
                    Canvas.SetLeft(itemToResize2, Canvas.GetLeft(itemToResize2) + linearWidthChange * Math.Cos(angle) + renderTransformOrigin.X * linearWidthChange * (1 - Math.Cos(angle)))
                Case HorizontalAlignment.Right
                    Canvas.SetTop(itemToResize2, Canvas.GetTop(itemToResize2) - renderTransformOrigin.X * linearWidthChange * Math.Sin(angle))
                    Canvas.SetLeft(itemToResize2, Canvas.GetLeft(itemToResize2) + linearWidthChange * renderTransformOrigin.X * (1 - Math.Cos(angle)))
            End Select
        End If

        ' Detach is called on the temporary wrapper after the element has been moved and resized.
        itemToResize2.Detach()
    End Sub
End Class
