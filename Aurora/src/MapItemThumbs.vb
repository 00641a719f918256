' Lets a user rotate, resize and move map items on a Canvas with drag thumbs. Each thumb acts on
' the FrameworkElement in its DataContext and, for a PlaceableMapItem, also on its SelectedItem (a
' FrameworkElement for rotation, an ink Stroke for resizing and moving). A thumb turns its own
' drag into a raise call on ThumbGroup and does the real work in the handler it subscribed to
' ThumbGroup's matching event in its constructor, so every thumb still subscribed responds;
' raising DetachGroupedThumbs unsubscribes them. Rotation depends on call order: DragStarted
' caches the center and start vector, each DragDelta recomputes the angle and applies it through
' the EndRotate event, and DragCompleted stores the final angle as the base for the next drag.
' When SnapToGrid is set, angles, offsets and size changes are rounded to multiples of
' GridAdorner.GridIntervalValue, and shared helpers scale or translate a Stroke directly.
Imports Telerik.Windows.Controls.Primitives
Imports System.Windows.Ink
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
''' <summary>
''' Rotates the DataContext element about its RenderTransformOrigin by keeping one RotateTransform
''' on it and setting that transform's Angle to an absolute value on every drag step.
''' </summary>
Public Class RotateThumb
    Inherits ValvivioMapThumb

    'cache a reference to the current transform.
    Private _currentRoot As FrameworkElement
    ''' <summary>
    ''' Cached transform of the item, filled lazily by the RotateTransform property below.
    ''' </summary>
    Private _rotateTransform As RotateTransform

    'keep track of the angle during a drag.
    Private _itemAngle As Double

    Private Shared _curConverter As New RotateThumbCursorConverter()

    ''' <summary>
    ''' The cache is only filled when a parent is found, so a Nothing result is looked up again on
    ''' the next access.
    ''' </summary>
    Private ReadOnly Property CurrentRoot() As FrameworkElement
        Get
            If (Me._currentRoot Is Nothing) Then
                Dim currentFe As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
                Me._currentRoot = TryCast(VisualTreeHelper.GetParent(currentFe), FrameworkElement)
            End If
            Return Me._currentRoot
        End Get
    End Property

    ''' <summary>
    ''' Reuses the item's RenderTransform when it is already a RotateTransform; any other kind of
    ''' transform is replaced by a new zero-angle RotateTransform, and _itemAngle is reset to match
    ''' that zero.
    ''' </summary>
    Private ReadOnly Property RotateTransform() As RotateTransform
        Get
            If (Me._rotateTransform Is Nothing) Then
                Dim designerItem As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
                Me._rotateTransform = TryCast(designerItem.RenderTransform, RotateTransform)
                If (Me._rotateTransform Is Nothing) Then
                    Me._rotateTransform = New RotateTransform(0)
                    designerItem.RenderTransform = Me._rotateTransform
                    Me._itemAngle = Me._rotateTransform.Angle
                End If
                ' Centering the origin makes the rotation pivot about the item's middle, which is
                ' the same point BeginRotate computes from RenderTransformOrigin. It runs only
                ' when the cache is first filled.
                designerItem.RenderTransformOrigin = New Point(0.5, 0.5)
            End If
            Return Me._rotateTransform
        End Get
    End Property

    ''' <summary>
    ''' Each instance stays subscribed to these group events until a DetachGroupedThumbs event is
    ''' raised, and it also receives the events that it raises itself.
    ''' </summary>
    Public Sub New()
        'setup grouping event handlers.
        AddHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        AddHandler ThumbGroup.EndRotate, AddressOf EndRotate
        AddHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Plain wrapper over _itemAngle. EndRotate reads it, and GroupRotateBeginRotate and
    ''' RotateCompleted write it.
    ''' </summary>
    Private Property ItemAngle() As Double
        Get
            Return _itemAngle
        End Get
        Set(value As Double)
            _itemAngle = value
        End Set
    End Property

    ''' <summary>
    ''' BeginRotate must run before RaiseBeginRotate. This thumb first fixes its own center and
    ''' start vector, then every grouped thumb, including this one, reloads ItemAngle from its
    ''' current transform.
    ''' </summary>
    Private Sub RotateThumb_DragStarted(sender As Object, e As DragStartedEventArgs) Handles MyBase.DragStarted
        'mouse drag has started so cache the CenterPoint and Start.
        BeginRotate()

        'raise event for grouping.
        ThumbGroup.RaiseBeginRotate()
    End Sub

    ''' <summary>
    ''' Each delta measures the full angle from the start vector captured in BeginRotate, not from
    ''' the previous delta, so DeltaAngle is cumulative for the whole drag. Vector.AngleBetween
    ''' returns degrees in the range -180 to 180, and with the screen's y axis pointing down a
    ''' positive value turns clockwise. For example, Start (10,0) and a current vector of (0,10)
    ''' give 90. Raising EndRotate then makes every grouped thumb apply ItemAngle plus this delta.
    ''' </summary>
    Private Sub RotateThumb_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles MyBase.DragDelta
        'find the mouse position.
        Dim currentPoint As Point = Mouse.GetPosition(CurrentRoot)

        'subtract the center from the current point since want to rotate about the center.
        Dim currentVector As Vector = Point.Subtract(currentPoint, CenterPoint)

        'find the change in angle since the start of the drag.
        DeltaAngle = Vector.AngleBetween(Start, currentVector)

        'raise event for grouping.
        ThumbGroup.RaiseEndRotate()
    End Sub

    ''' <summary>
    ''' After this event each grouped thumb copies its final transform angle into ItemAngle, which
    ''' becomes the base for the next drag.
    ''' </summary>
    Private Sub RotateThumb_DragCompleted(sender As Object, e As DragCompletedEventArgs) Handles MyBase.DragCompleted
        ThumbGroup.RaiseRotateCompleted()
    End Sub

    ''' <summary>
    ''' Runs for every grouped thumb when any of them starts a drag, so each thumb's base angle
    ''' matches its own transform before deltas arrive.
    ''' </summary>
    Private Sub GroupRotateBeginRotate()
        'update itemAngle as the transform may have changed from the child item rotating.
        ItemAngle = RotateTransform.Angle
    End Sub

    ''' <summary>
    ''' The center is the item's size scaled by its RenderTransformOrigin, so a 100x40 item with
    ''' origin (0.5,0.5) gives (50,20) in item space before it is translated into CurrentRoot. If
    ''' DataContext is not a FrameworkElement, CenterPoint and Start keep their previous values.
    ''' </summary>
    Private Sub BeginRotate()
        Dim designerItem As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If (designerItem IsNot Nothing) Then
            'find the center point of the designerItem and translate onto the parent
            Dim itemCenter As New Point(designerItem.ActualWidth * designerItem.RenderTransformOrigin.X,
                designerItem.ActualHeight * designerItem.RenderTransformOrigin.Y)
            CenterPoint = designerItem.TranslatePoint(itemCenter, CurrentRoot)

            'find the current position of the mouse in terms of the parent.
            Dim currentPoint As Point = Mouse.GetPosition(CurrentRoot)

            'subtract the center from the start since want to rotate about the center.
            Start = Point.Subtract(currentPoint, CenterPoint)
        End If
    End Sub

    ''' <summary>
    ''' Sets an absolute angle of base plus rounded delta. For example, ItemAngle 30 and DeltaAngle
    ''' 44.6 give 30 + 45 = 75.
    ''' </summary>
    Private Sub EndRotate()
        Dim designerItem As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If (designerItem IsNot Nothing AndAlso CurrentRoot IsNot Nothing) Then
            Dim desiredAngle As Double = ItemAngle + Math.Round(DeltaAngle, 0)
            ' The grid interval is used here as degrees. With an interval of 10, 75 / 10 = 7.5
            ' rounds half-to-even to 8, which gives 80.
            If SnapToGrid Then
                desiredAngle = Math.Round(desiredAngle / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            ' Goes through the property, so the transform is created and cached on first use if
            ' the item had none.
            RotateTransform.Angle = desiredAngle

            'an angle has been calculated, updating the layout is required
            'as soon as possible to help prevent flickering to due other
            'mouse event handlers
            designerItem.InvalidateMeasure()

            'Snap rotation of selected item if attached to map item
            If designerItem.[GetType]() Is GetType(PlaceableMapItem) Then
                ' The exact type check excludes subclasses of PlaceableMapItem. A selected child
                ' that is not a MapLabel is cast to FrameworkElement and given the same absolute
                ' angle, so it turns together with its container.
                If Not (CType(designerItem, PlaceableMapItem).SelectedItem Is Nothing) AndAlso Not (TypeOf CType(designerItem, PlaceableMapItem).SelectedItem Is MapLabel) Then
                    Dim selectedFe As FrameworkElement = CType(CType(designerItem, PlaceableMapItem).SelectedItem, FrameworkElement)

                    ' A child without a RotateTransform gets a new one, which replaces any other
                    ' RenderTransform it had, with a centered origin, matching how the container
                    ' itself is set up.
                    Dim Rotate As RotateTransform = TryCast(selectedFe.RenderTransform, RotateTransform)
                    If Rotate Is Nothing Then
                        Rotate = New RotateTransform(0)
                        selectedFe.RenderTransform = Rotate
                    End If
                    Rotate.Angle = desiredAngle
                    selectedFe.RenderTransformOrigin = New Point(0.5, 0.5)
                    'layout must be updated as soon as possible
                    selectedFe.InvalidateMeasure()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Called through the group event when a drag ends, so the next drag adds its delta to the
    ''' final angle instead of the angle that held before this drag.
    ''' </summary>
    Private Sub RotateCompleted()
        'store the final angle.
        ItemAngle = RotateTransform.Angle
    End Sub

    'Removes grouping handlers from an ungrouped thumb.
    Private Sub DetachGroupedThumbs()
        'remove grouping event handlers.
        RemoveHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        ' Removes exactly the delegates added in the constructor, after which this thumb no longer
        ' follows group rotations.
        RemoveHandler ThumbGroup.EndRotate, AddressOf EndRotate
        RemoveHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class

''' <summary>
''' Resizes the DataContext element from the edge or corner given by the thumb's alignments and, for
''' a PlaceableMapItem whose SelectedItem is a Stroke, scales that stroke by the same ratios.
''' </summary>
Public Class ResizeInkThumb
    Inherits ValvivioMapThumb
    ''' <summary>
    ''' Subscribes to the group resize event, so a drag on any grouped resize thumb reaches every
    ''' instance, and Resize then filters them by alignment.
    ''' </summary>
    Public Sub New()
        'Setup grouping event handlers
        AddHandler ThumbGroup.Resize, AddressOf GroupThumbResize
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Forwards the shared drag values together with the alignment of the thumb that was dragged.
    ''' </summary>
    Private Sub GroupThumbResize(e As ResizeEventArgs)
        Resize(e.HorizontalChange, e.VerticalChange, e.HorizontalAlignment, e.VerticalAlignment)
    End Sub

    ''' <summary>
    ''' Passes this thumb's own alignments, so only grouped thumbs with the same orientation act on
    ''' the change. Marking the event handled stops it from reaching other DragDelta handlers along
    ''' its route.
    ''' </summary>
    Private Sub ResizeThumb_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles MyBase.DragDelta
        ThumbGroup.RaiseResize(e.HorizontalChange, e.VerticalChange, Me.HorizontalAlignment, Me.VerticalAlignment)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' d_w and d_h hold how much the width and height shrink, so positive values make the item
    ''' smaller. A thumb whose alignment is Stretch or Center on an axis leaves that axis unchanged.
    ''' </summary>
    Private Sub Resize(deltaWidth As Double, deltaHeight As Double, halign As HorizontalAlignment, valign As VerticalAlignment)
        'Only change the thumb size if the thumb passed in is the same orientation as this thumb
        If Me.VerticalAlignment = valign And Me.HorizontalAlignment = halign Then
            Dim designerItem As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
            If (designerItem IsNot Nothing) Then
                ' With snapping on, this calls the shared Move with a zero offset, which moves the
                ' selected stroke's top-left corner onto the nearest grid point and shifts the
                ' item by the same vector before resizing. That call casts the item to
                ' PlaceableMapItem.
                If SnapToGrid Then
                    MoveInkThumb.Move(designerItem, 0, 0, SnapToGrid)
                End If
                Dim d_h As Double = 0
                Dim d_w As Double = 0
                Dim currentRotationRadians As Double = 0

                ' Get rotation angle if any exists
                currentRotationRadians = RetrieveRotationAngle(designerItem)

                'Adjust transform origin & position based on where the control point is being dragged from

                Dim transformOrigin As Point = designerItem.RenderTransformOrigin

                ' Each case is capped at ActualHeight minus MinHeight, with an infinite MinHeight
                ' treated as 0, so the height never drops below the minimum. For example, with
                ' height 50, minimum 20 and a top thumb dragged down 40, d_h is Min(40, 30) = 30.
                ' A bottom thumb dragged down 10 gives d_h = -10, which grows the item.
                Select Case valign
                    'Top thumb moves + X and deducts from height per Y
                    Case VerticalAlignment.Bottom
                        d_h = Math.Min(-deltaHeight, designerItem.ActualHeight - (If(Double.IsInfinity(designerItem.MinHeight), 0, designerItem.MinHeight)))
                        Exit Select
                        'Bottom thumb moves -X and deducts from height per Y
                    Case VerticalAlignment.Top
                        d_h = Math.Min(deltaHeight, designerItem.ActualHeight - (If(Double.IsInfinity(designerItem.MinHeight), 0, designerItem.MinHeight)))
                        Exit Select
                End Select

                ' Same rule for width. A left thumb's positive change shrinks the width, and a
                ' right thumb's change is negated so that dragging right makes the item wider.
                Select Case halign
                    'Left thumb moves +Y and deducts from width per X
                    Case HorizontalAlignment.Left
                        d_w = Math.Min(deltaWidth, designerItem.ActualWidth - (If(Double.IsInfinity(designerItem.MinWidth), 0, designerItem.MinWidth)))
                        Exit Select
                        'Right thumb moves -Y and deducts from width per X
                    Case HorizontalAlignment.Right
                        d_w = Math.Min(-deltaWidth, designerItem.ActualWidth - (If(Double.IsInfinity(designerItem.MinWidth), 0, designerItem.MinWidth)))
                        Exit Select
                End Select

                ' Rounding is half-to-even. With an interval of 10, a shrink of 14 becomes 10, 15
                ' becomes 20 and 25 becomes 20.
                If SnapToGrid Then
                    d_w = Math.Round(d_w / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    d_h = Math.Round(d_h / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                End If

                ' The new size is worked out before the item moves; the stroke scale ratios below
                ' are based on it.
                Dim nw As Double = designerItem.ActualWidth - d_w
                Dim nh As Double = designerItem.ActualHeight - d_h

                'Resize ink if back end object is an ink based map item
                If designerItem.[GetType]() Is GetType(PlaceableMapItem) Then
                    ' The ratios are new size over old size. For example, width 100 with d_w 20
                    ' gives nw 80, so delta_x = 0.8.
                    If Not (CType(designerItem, PlaceableMapItem).SelectedItem Is Nothing) AndAlso CType(designerItem, PlaceableMapItem).SelectedItem.[GetType]() Is GetType(Stroke) Then
                        Dim selectedStroke As Stroke = CType(CType(designerItem, PlaceableMapItem).SelectedItem, Stroke)
                        Dim delta_x As Double
                        Dim delta_y As Double
                        Dim primaryVerticalCoordinate As Double
                        Dim primaryHorizontalCoordinate As Double

                        delta_x = nw / designerItem.ActualWidth
                        delta_y = nh / designerItem.ActualHeight

                        'Get primary horizontal coordinate that will be held constant when scaling the ink stroke
                        If Not valign = VerticalAlignment.Stretch And Not halign = HorizontalAlignment.Stretch Then
                            'If thumb has been grabbed from side or corner of the stroke 
                            Select Case valign
                                ' For a corner thumb, the anchor that stays fixed is the corner of
                                ' the stroke's bounds diagonally opposite the dragged corner. For
                                ' example, a bottom-left thumb keeps the top-right corner in
                                ' place.
                                Case VerticalAlignment.Bottom
                                    Select Case halign
                                        Case HorizontalAlignment.Left
                                            primaryHorizontalCoordinate = selectedStroke.GetBounds().TopRight.X
                                            primaryVerticalCoordinate = selectedStroke.GetBounds().TopRight.Y
                                            Exit Select
                                        Case HorizontalAlignment.Right
                                            primaryHorizontalCoordinate = selectedStroke.GetBounds().TopLeft.X
                                            primaryVerticalCoordinate = selectedStroke.GetBounds().TopLeft.Y
                                            Exit Select
                                    End Select
                                    Exit Select
                                Case VerticalAlignment.Top
                                    Select Case halign
                                        Case HorizontalAlignment.Left
                                            primaryHorizontalCoordinate = selectedStroke.GetBounds().BottomRight.X
                                            primaryVerticalCoordinate = selectedStroke.GetBounds().BottomRight.Y
                                            Exit Select
                                        Case HorizontalAlignment.Right
                                            primaryHorizontalCoordinate = selectedStroke.GetBounds().BottomLeft.X
                                            primaryVerticalCoordinate = selectedStroke.GetBounds().BottomLeft.Y
                                            Exit Select
                                    End Select
                                    Exit Select
                            End Select
                        Else
                            'If thumb has been grabbed from either the side or vertical border of the stroke
                            Select Case valign
                                ' For an edge thumb, only one of the two selects below matches. A
                                ' vertical drag anchors on the opposite horizontal edge of the
                                ' bounds, and a horizontal drag anchors on the opposite vertical
                                ' edge.
                                Case VerticalAlignment.Bottom
                                    primaryVerticalCoordinate = selectedStroke.GetBounds().TopLeft.Y
                                    primaryHorizontalCoordinate = selectedStroke.GetBounds().TopLeft.X
                                    Exit Select
                                Case VerticalAlignment.Top
                                    primaryVerticalCoordinate = selectedStroke.GetBounds().BottomLeft.Y
                                    primaryHorizontalCoordinate = selectedStroke.GetBounds().BottomLeft.X
                                    Exit Select
                            End Select
                            Select Case halign
                                Case HorizontalAlignment.Left
                                    primaryVerticalCoordinate = selectedStroke.GetBounds().TopRight.Y
                                    primaryHorizontalCoordinate = selectedStroke.GetBounds().TopRight.X
                                    Exit Select
                                Case HorizontalAlignment.Right
                                    primaryVerticalCoordinate = selectedStroke.GetBounds().TopLeft.Y
                                    primaryHorizontalCoordinate = selectedStroke.GetBounds().TopLeft.X
                                    Exit Select
                            End Select
                        End If

                        ' ScaleAt scales about the anchor, so that point of the stroke stays put.
                        ' Passing False to Stroke.Transform leaves the stylus tip shape unscaled.
                        Dim m As Matrix = New Matrix()
                        m.ScaleAt(delta_x, delta_y, primaryHorizontalCoordinate, primaryVerticalCoordinate)
                        selectedStroke.Transform(m, False)
                    End If
                End If

                ' The angle from RetrieveRotationAngle is used here as radians. At zero rotation a
                ' bottom thumb moves nothing, because the top stays put while the height changes,
                ' and a top thumb moves Top down by d_h so that the bottom edge stays fixed. When
                ' the item is rotated, extra terms depending on the angle and the origin are
                ' added. For example, at 90 degrees with origin Y 0.5, a top thumb adds 0.5 * d_h
                ' to Top and subtracts 0.5 * d_h from Left.
                Select Case valign
                    Case VerticalAlignment.Bottom
                        Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) +
                            transformOrigin.Y * d_h * (1 - Math.Cos(-currentRotationRadians)))
                        'Rotate only adjustment - do not modify
                        Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) -
                                d_h * transformOrigin.Y * Math.Sin(-currentRotationRadians))
                        Exit Select
                    Case VerticalAlignment.Top
                        'Rotate only adjustment - do not modify
                        Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) +
                            d_h * Math.Cos(-currentRotationRadians) + transformOrigin.Y * d_h * (1 - Math.Cos(-currentRotationRadians)))
                        Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) +
                            d_h * Math.Sin(-currentRotationRadians) - transformOrigin.Y * d_h * Math.Sin(-currentRotationRadians))
                        Exit Select
                End Select

                'clockwise resizing
                Select Case halign
                    ' Same pattern for width. At zero rotation a left thumb shifts Left by d_w and
                    ' a right thumb moves nothing; otherwise sine and cosine offsets built from
                    ' origin X are added.
                    Case HorizontalAlignment.Left
                        Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) +
                            d_w * Math.Sin(currentRotationRadians) - transformOrigin.X * d_w * Math.Sin(currentRotationRadians))
                        Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) +
                            d_w * Math.Cos(currentRotationRadians) + transformOrigin.X * d_w * (1 - Math.Cos(currentRotationRadians)))
                        Exit Select
                    Case HorizontalAlignment.Right
                        Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) -
                            transformOrigin.X * d_w * Math.Sin(currentRotationRadians))
                        'Rotate only adjustment
                        Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) +
                            d_w * transformOrigin.X * (1 - Math.Cos(currentRotationRadians)))
                        Exit Select
                End Select

                ' ActualWidth and ActualHeight only change after a layout pass, so these equal the
                ' values computed before the item was moved.
                nw = designerItem.ActualWidth - d_w
                nh = designerItem.ActualHeight - d_h

                ' Sets explicit sizes no smaller than the minimum, with an infinite minimum
                ' treated as 0. An infinite result falls back to the minimum. For example, nw 15
                ' with MinWidth 20 gives a width of 20.
                designerItem.Width = Math.Max(If(Double.IsInfinity(designerItem.MinWidth), 0, designerItem.MinWidth), If(Double.IsInfinity(nw), designerItem.MinWidth, nw))
                designerItem.Height = Math.Max(If(Double.IsInfinity(designerItem.MinHeight), 0, designerItem.MinHeight), If(Double.IsInfinity(nh), designerItem.MinHeight, nh))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Scales the stroke about the top-left corner of its bounds so that its width and height
    ''' shrink by the given amounts. Here d_w and d_h hold the new size, not a change. For example,
    ''' 100x50 bounds with deltaWidth 20 and deltaHeight -10 become 80x60, which is a scale of 0.8
    ''' by 1.2.
    ''' </summary>
    Public Shared Sub ResizeStroke(selectedStroke As Stroke, deltaWidth As Double, deltaHeight As Double)

        Dim d_h As Double = 0
        Dim d_w As Double = 0
        Dim nw As Double
        Dim nh As Double
        Dim primaryVerticalCoordinate As Double
        Dim primaryHorizontalCoordinate As Double

        Dim rect = selectedStroke.GetBounds()
        Dim oldHeight As Double = rect.BottomLeft.Y - rect.TopLeft.Y
        Dim oldWidth As Double = rect.TopRight.X - rect.TopLeft.X

        d_w = oldWidth - deltaWidth
        ' Width
        d_h = oldHeight - deltaHeight
        ' Height

        nw = d_w
        ' New width
        nh = d_h
        ' New height

        Dim delta_x As Double = nw / oldWidth
        ' Delta x coordinate
        Dim delta_y As Double = nh / oldHeight
        ' Delta y coordinate

        primaryVerticalCoordinate = rect.TopLeft.Y
        primaryHorizontalCoordinate = rect.TopLeft.X
        Dim m As Matrix = New Matrix()
        m.ScaleAt(delta_x, delta_y, primaryHorizontalCoordinate, primaryVerticalCoordinate)
        selectedStroke.Transform(m, False)
    End Sub

    ''' <summary>
    ''' Works out which edges moved by comparing the stroke's current bounds with newRect. A changed
    ''' bottom wins over the top, and a changed left wins over the right. If neither vertical edge
    ''' changed, d_h comes out as 0.
    ''' </summary>
    Public Shared Sub ResizeStroke(selectedStroke As Stroke, newRect As Rect)
        Dim d_h As Double = 0
        Dim d_w As Double = 0
        Dim valign As VerticalAlignment
        Dim halign As HorizontalAlignment

        Dim rect = selectedStroke.GetBounds()
        Dim oldHeight As Double = rect.BottomLeft.Y - rect.TopLeft.Y
        Dim oldWidth As Double = rect.TopRight.X - rect.TopLeft.X

        ' Determine if change was on top or bottom
        If rect.BottomLeft.Y <> newRect.BottomLeft.Y Then
            ' Bottom is different
            valign = VerticalAlignment.Bottom
            ' Example: bounds from y 0 to 50 and a new bottom of 70 give d_h = -20. Below, the
            ' height becomes 50 + 20 = 70, a factor of 1.4 anchored at the top.
            d_h = rect.BottomLeft.Y - newRect.BottomLeft.Y
        Else
            ' Top must be different
            valign = VerticalAlignment.Top
            ' Example: a new top of -10 over an old top of 0 gives d_h = 10, which is negated
            ' below, so the height grows to 60 with the bottom held fixed.
            d_h = rect.TopLeft.Y - newRect.TopLeft.Y
        End If

        ' Determine if change was on left or right
        If rect.TopLeft.X <> newRect.TopLeft.X Then
            ' Left is different
            halign = HorizontalAlignment.Left
            d_w = rect.TopLeft.X - newRect.TopLeft.X
        Else
            ' Right must be different
            halign = HorizontalAlignment.Right
            d_w = rect.TopRight.X - newRect.TopRight.X
        End If

        ' These sign flips turn edge differences into shrink amounts in the same convention Resize
        ' uses: a positive value makes the stroke smaller.
        Dim delta_change_height As Double = 0
        Dim delta_change_width As Double = 0

        Select Case valign
            Case VerticalAlignment.Bottom
                'Positive delta change
                delta_change_height = d_h
                Exit Select
                'Negative delta change
            Case VerticalAlignment.Top
                delta_change_height = -d_h
                Exit Select
        End Select

        Select Case halign
            Case HorizontalAlignment.Left
                'Negative delta change
                delta_change_width = -d_w
                Exit Select
                'Positive delta change
            Case HorizontalAlignment.Right
                delta_change_width = d_w
                Exit Select
        End Select

        ' The resulting ratios scale the stroke so that its bounds reach the size of newRect, with
        ' the anchor chosen below held fixed.
        Dim nw_selected As Double = oldWidth - delta_change_width
        Dim nh_selected As Double = oldHeight - delta_change_height

        Dim delta_x As Double = nw_selected / oldWidth
        Dim delta_y As Double = nh_selected / oldHeight

        Dim primaryHorizontalCoordinateLine As Double
        Dim primaryVerticalCoordinateLine As Double

        ' Chooses the anchor with the same rules as Resize: the corner or edge opposite the ones
        ' that moved.
        If Not valign = VerticalAlignment.Stretch And Not halign = HorizontalAlignment.Stretch Then
            'If thumb has been grabbed from side or corner of the stroke 
            Select Case valign
                Case VerticalAlignment.Bottom
                    Select Case halign
                        Case HorizontalAlignment.Left
                            primaryHorizontalCoordinateLine = selectedStroke.GetBounds().TopRight.X
                            primaryVerticalCoordinateLine = selectedStroke.GetBounds().TopRight.Y
                            Exit Select
                        Case HorizontalAlignment.Right
                            primaryHorizontalCoordinateLine = selectedStroke.GetBounds().TopLeft.X
                            primaryVerticalCoordinateLine = selectedStroke.GetBounds().TopLeft.Y
                            Exit Select
                    End Select
                    Exit Select
                Case VerticalAlignment.Top
                    Select Case halign
                        Case HorizontalAlignment.Left
                            primaryHorizontalCoordinateLine = selectedStroke.GetBounds().BottomRight.X
                            primaryVerticalCoordinateLine = selectedStroke.GetBounds().BottomRight.Y
                            Exit Select
                        Case HorizontalAlignment.Right
                            primaryHorizontalCoordinateLine = selectedStroke.GetBounds().BottomLeft.X
                            primaryVerticalCoordinateLine = selectedStroke.GetBounds().BottomLeft.Y
                            Exit Select
                    End Select
                    Exit Select
            End Select
        Else
            'If thumb has been grabbed from either the side or vertical border of the stroke
            Select Case valign
                Case VerticalAlignment.Bottom
                    primaryVerticalCoordinateLine = selectedStroke.GetBounds().TopLeft.Y
                    primaryHorizontalCoordinateLine = selectedStroke.GetBounds().TopLeft.X
                    Exit Select
                Case VerticalAlignment.Top
                    primaryVerticalCoordinateLine = selectedStroke.GetBounds().BottomLeft.Y
                    primaryHorizontalCoordinateLine = selectedStroke.GetBounds().BottomLeft.X
                    Exit Select
            End Select
            Select Case halign
                Case HorizontalAlignment.Left
                    primaryVerticalCoordinateLine = selectedStroke.GetBounds().TopRight.Y
                    primaryHorizontalCoordinateLine = selectedStroke.GetBounds().TopRight.X
                    Exit Select
                Case HorizontalAlignment.Right
                    primaryVerticalCoordinateLine = selectedStroke.GetBounds().TopLeft.Y
                    primaryHorizontalCoordinateLine = selectedStroke.GetBounds().TopLeft.X
                    Exit Select
            End Select
        End If

        ' Scales about the anchor without resizing the stylus tip.
        Dim ms As Matrix = New Matrix()
        ms.ScaleAt(delta_x, delta_y, primaryHorizontalCoordinateLine, primaryVerticalCoordinateLine)
        selectedStroke.Transform(ms, False)
    End Sub

    ''' <summary>
    ''' Undoes both constructor subscriptions, so this thumb stops reacting to group resizes.
    ''' </summary>
    Private Sub DetachGroupedThumbs()
        'Remove grouping handlers
        RemoveHandler ThumbGroup.Resize, AddressOf GroupThumbResize
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class

''' <summary>
''' Drags the DataContext element across its Canvas and moves its selected ink Stroke by the same
''' offset, so the item and its ink stay together.
''' </summary>
Public Class MoveInkThumb
    Inherits ValvivioMapThumb

    ''' <summary>
    ''' Subscribes to DragDelta with AddHandler and to the group move event, so a drag on any
    ''' grouped move thumb reaches every instance.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.Cursor = Cursors.SizeAll

        'setup drag event handler.
        AddHandler DragDelta, AddressOf MoveThumb_DragDelta

        'Setup grouping event handlers.
        AddHandler ThumbGroup.Move, AddressOf GroupThumbMove
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Each grouped thumb moves its own item but corrects the offset using the rotation of the
    ''' element that was originally dragged.
    ''' </summary>
    Private Sub GroupThumbMove(e As MoveEventArgs)
        Move(e.HorizontalChange, e.VerticalChange, e.OriginalItemMoved)
    End Sub

    ''' <summary>
    ''' Passes the dragged element along with the raw offset so that every grouped thumb can correct
    ''' that offset against the same element.
    ''' </summary>
    Private Sub MoveThumb_DragDelta(sender As Object, e As DragDeltaEventArgs)
        ThumbGroup.RaiseMove(e.HorizontalChange, e.VerticalChange, TryCast(DataContext, FrameworkElement))
        e.Handled = True
    End Sub

    ''' <summary>
    ''' The item is cast to PlaceableMapItem, and its SelectedItem to Stroke, which gives Nothing
    ''' when nothing is selected. The offset is passed through CorrectXYRotation before it is used.
    ''' </summary>
    Private Sub Move(horizontalChange As Double, verticalChange As Double, originalItemMoved As FrameworkElement)
        Dim designerItem As FrameworkElement = TryCast(DataContext, FrameworkElement)
        If (designerItem IsNot Nothing) Then
            Dim selectedStroke As Stroke = CType(CType(designerItem, PlaceableMapItem).SelectedItem, Stroke)
            Dim Line As New Point(horizontalChange, verticalChange)
            Line = CorrectXYRotation(originalItemMoved, Line)

            ' Snapping happens in two steps. First the stroke's top-left corner is pulled onto the
            ' nearest grid point and the item is shifted by the same vector; then the drag offset
            ' is rounded to the interval. For example, with an interval of 10, a top-left of
            ' (23,47) snaps to (20,50) with v = (-3,3), and an offset of (14,6) becomes (10,10).
            If SnapToGrid Then
                If (selectedStroke IsNot Nothing) Then
                    Dim currentCoord As Point = New Point(Canvas.GetLeft(designerItem), Canvas.GetTop(designerItem))
                    Dim topLeftStroke = selectedStroke.GetBounds()
                    Dim firstPoint As Point = New Point(topLeftStroke.TopLeft.X, topLeftStroke.TopLeft.Y)
                    Dim tempPoint As Point = New Point(Math.Round(firstPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue,
                                                       Math.Round(firstPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                    Dim v As Vector = Point.Subtract(tempPoint, firstPoint)
                    Dim snapInkMatrix As Matrix = New Matrix()
                    snapInkMatrix.Translate(v.X, v.Y)
                    selectedStroke.Transform(snapInkMatrix, False)
                    Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) + v.X)
                    Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) + v.Y)
                End If

                Line.X = Math.Round(Line.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                Line.Y = Math.Round(Line.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            'do not remove this unless testing objects snapping
            Dim mi As Matrix = New Matrix()

            ' The item and its stroke are both shifted by the same corrected offset, which keeps
            ' the ink aligned with the item that holds it.
            Canvas.SetLeft(designerItem, Canvas.GetLeft(designerItem) + Line.X)
            Canvas.SetTop(designerItem, Canvas.GetTop(designerItem) + Line.Y)

            'Move ink if back end object is an ink based map item
            If designerItem.[GetType]() Is GetType(PlaceableMapItem) And Not CType(designerItem, PlaceableMapItem).SelectedItem Is Nothing Then
                mi.Translate(Line.X, Line.Y)
                selectedStroke.Transform(mi, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as the instance Move, except that the snap flag is passed in and the rotation
    ''' correction uses the item itself. Resize calls it with a zero offset only to snap the stroke
    ''' and the item to the grid.
    ''' </summary>
    Public Shared Sub Move(item As FrameworkElement, horizontalChange As Double, verticalChange As Double, snapToGrid As Boolean)
        If item IsNot Nothing Then
            Dim selectedStroke As Stroke = CType(CType(item, PlaceableMapItem).SelectedItem, Stroke)
            Dim Line As New Point(horizontalChange, verticalChange)

            Line = CorrectXYRotation(item, Line)

            If snapToGrid Then
                If selectedStroke IsNot Nothing Then
                    Dim currentCoord As Point = New Point(Canvas.GetLeft(item), Canvas.GetTop(item))
                    Dim topLeftStroke = selectedStroke.GetBounds()
                    Dim firstPoint As Point = New Point(topLeftStroke.TopLeft.X, topLeftStroke.TopLeft.Y)
                    Dim tempPoint As Point = New Point(Math.Round(firstPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue,
                                                       Math.Round(firstPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                    Dim v As Vector = Point.Subtract(tempPoint, firstPoint)
                    Dim snapInkMatrix As Matrix = New Matrix()

                    snapInkMatrix.Translate(v.X, v.Y)
                    selectedStroke.Transform(snapInkMatrix, False)
                    Canvas.SetLeft(item, Canvas.GetLeft(item) + v.X)
                    Canvas.SetTop(item, Canvas.GetTop(item) + v.Y)
                End If

                Line.X = Math.Round(Line.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                Line.Y = Math.Round(Line.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            End If

            Dim mi As Matrix = New Matrix()
            Canvas.SetLeft(item, Canvas.GetLeft(item) + Line.X)
            Canvas.SetTop(item, Canvas.GetTop(item) + Line.Y)

            If item.[GetType]() Is GetType(PlaceableMapItem) And Not CType(item, PlaceableMapItem).SelectedItem Is Nothing Then
                mi.Translate(Line.X, Line.Y)
                selectedStroke.Transform(mi, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Moves a stroke on its own, with no map item to shift. When snapping, the top-left of its
    ''' bounds is first pulled onto the grid, and then the offset is rounded to the interval.
    ''' </summary>
    Public Shared Sub MoveStroke(element As Stroke, horizontalChange As Double, verticleChange As Double, snapToGrid As Boolean)
        Dim topLeftStroke = element.GetBounds()
        Dim Line As New Point(horizontalChange, verticleChange)

        If snapToGrid Then
            If element IsNot Nothing Then
                Dim firstPoint As Point = New Point(topLeftStroke.TopLeft.X, topLeftStroke.TopLeft.Y)
                Dim tempPoint As Point = New Point(Math.Round(firstPoint.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue,
                                                   Math.Round(firstPoint.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue)
                Dim v As Vector = Point.Subtract(tempPoint, firstPoint)
                Dim snapInkMatrix As Matrix = New Matrix()

                snapInkMatrix.Translate(v.X, v.Y)
                element.Transform(snapInkMatrix, False)
            End If

            Line.X = Math.Round(Line.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            Line.Y = Math.Round(Line.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
        End If

        Dim mi As Matrix = New Matrix()
        If element IsNot Nothing Then
            mi.Translate(Line.X, Line.Y)
            element.Transform(mi, False)
        End If
    End Sub

    ''' <summary>
    ''' Translates the stroke horizontally so that the left edge of its bounds lands at newTopLeftX.
    ''' For example, a left edge of 30 and a target of 50 give a shift of (20,0).
    ''' </summary>
    Public Shared Sub MoveStrokeAlongX(element As Stroke, newTopLeftX As Double)
        Dim topLeftStroke = element.GetBounds()
        Dim horizontalChange = newTopLeftX - topLeftStroke.TopLeft.X
        Dim verticleChange = 0
        Dim Line As New Point(horizontalChange, verticleChange)

        Dim mi As Matrix = New Matrix()
        If element IsNot Nothing Then
            mi.Translate(Line.X, Line.Y)
            element.Transform(mi, False)
        End If
    End Sub

    ''' <summary>
    ''' Translates the stroke vertically so that the top edge of its bounds lands at newTopLeftY,
    ''' leaving x unchanged.
    ''' </summary>
    Public Shared Sub MoveStrokeAlongY(element As Stroke, newTopLeftY As Double)
        Dim topLeftStroke = element.GetBounds()
        Dim horizontalChange = 0
        Dim verticleChange = newTopLeftY - topLeftStroke.TopLeft.Y
        Dim Line As New Point(horizontalChange, verticleChange)

        Dim mi As Matrix = New Matrix()
        If element IsNot Nothing Then
            mi.Translate(Line.X, Line.Y)
            element.Transform(mi, False)
        End If
    End Sub

    'Removes grouping handlers from an ungrouped thumb.
    Private Sub DetachGroupedThumbs()
        'remove grouping event handlers.
        RemoveHandler ThumbGroup.Move, AddressOf GroupThumbMove
        ' Undoes both constructor group subscriptions. The DragDelta handler stays attached, so
        ' this thumb still raises moves.
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub
End Class
