Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media
Imports System.Windows.Data
Imports System.Windows.Ink
Imports System.Windows.Input

Public Class RotateInkThumb
    Inherits ValvivioMapThumb

    Private _currentRoot As FrameworkElement
    Private Shared _curConverter As New RotateThumbCursorConverter
    Private _rotateTransform As RotateTransform
    Private _itemAngle As Double

    Public Sub New()
        AddHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        AddHandler ThumbGroup.EndRotate, AddressOf EndRotate
        AddHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        AddHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

#Region "Properties"
    ''' <summary>
    ''' This property holds and allows us to Get/Set the control that will need
    ''' to be rotated.
    ''' </summary>
    Private ReadOnly Property CurrentRoot() As FrameworkElement
        Get
            If _currentRoot Is Nothing Then
                ' Cached on first use. The parent of the bound element is the space in which the
                ' mouse and center points are measured.
                Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
                _currentRoot = TryCast(VisualTreeHelper.GetParent(contentControl), FrameworkElement)
            End If

            Return _currentRoot
        End Get
    End Property

    ''' <summary>
    ''' In order to allow RotateTransform chaining, for example: <see cref="CanvasReplicator.Replicator_ReplicationStarted"/>, we
    ''' need to be able to get the current RotateTransform.
    ''' </summary>
    Private ReadOnly Property RotateTransform() As System.Windows.Media.RotateTransform
        Get
            If _rotateTransform Is Nothing Then
                Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)

                ' An existing RotateTransform is reused so its angle carries into the next
                ' rotation. Any other kind of render transform is replaced.
                _rotateTransform = TryCast(contentControl.RenderTransform, System.Windows.Media.RotateTransform)
                If _rotateTransform Is Nothing Then
                    _rotateTransform = New System.Windows.Media.RotateTransform(0)
                    contentControl.RenderTransform = _rotateTransform
                    ' Only a newly created transform resets the stored item angle, to 0.
                    _itemAngle = _rotateTransform.Angle
                End If
                ' Rotates around the middle of the control. BeginRotate reads this origin to
                ' locate the pivot.
                contentControl.RenderTransformOrigin = New Point(0.5, 0.5)
            End If

            Return _rotateTransform
        End Get
    End Property

    ''' <summary>
    ''' This property holds the angle of the selected item at the beginning of the drag so that it can be applied back when done scaling
    ''' </summary>
    Private Property ItemAngle() As Double
        Get
            Return _itemAngle
        End Get
        Set(Value As Double)
            _itemAngle = Value
        End Set
    End Property

    Private Property SelectedItemCenter As Point
    Private Property LastAngle As Double
#End Region

    Private Sub RotateThumb_DragStarted(sender As Object, e As DragStartedEventArgs) Handles MyBase.DragStarted
        ' The pivot and start vector must be set before the group event captures each item's
        ' existing angle.
        BeginRotate()
        ThumbGroup.RaiseBeginRotate()
    End Sub

    Private Sub RotateThumb_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles MyBase.DragDelta
        ' Retrieving the current mouse cords.
        Dim currentPoint As Point = Mouse.GetPosition(CurrentRoot)

        Dim deltaVector As Vector = Point.Subtract(currentPoint, CenterPoint)

        ' Calculate the angle between the center and where we clicked
        DeltaAngle = Vector.AngleBetween(Start, deltaVector)

        ' Raising the group event makes every subscribed thumb apply the angle, including this
        ' one, so grouped items turn together.
        ThumbGroup.RaiseEndRotate()
    End Sub

    Private Sub RotateThumb_DragCompleted(sender As Object, e As DragCompletedEventArgs) Handles MyBase.DragCompleted
        ThumbGroup.RaiseRotateCompleted()
    End Sub

    Private Sub GroupRotateBeginRotate()
        'Need to capture the existing angle of the retangle so that it can be added to what is returned in the EndRotate function - otherwise it is lost
        ItemAngle = RotateTransform.Angle

        'Need to capture the bounds of the skinny rect
        Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If contentControl.GetType Is GetType(PlaceableMapItem) AndAlso (CType(contentControl, PlaceableMapItem).SelectedItem) IsNot Nothing Then
            Dim selectedStroke As Stroke = CType(CType(contentControl, PlaceableMapItem).SelectedItem, Stroke)
            Dim vectorX As Double = selectedStroke.GetBounds.TopRight.X - selectedStroke.GetBounds.TopLeft.X
            Dim vectorY As Double = selectedStroke.GetBounds.BottomLeft.Y - selectedStroke.GetBounds.TopLeft.Y
            ' Center of the stroke's bounds. Bounds at (10,20) sized 40x6 give (30,23).
            SelectedItemCenter = New Point(selectedStroke.GetBounds.TopLeft.X + (vectorX / 2), selectedStroke.GetBounds.TopLeft.Y + (vectorY / 2))
        End If
    End Sub

    Private Sub BeginRotate()
        Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If contentControl IsNot Nothing Then
            ' Retrieving the center of the object.
            Dim originalCenter As New Point(contentControl.ActualWidth * contentControl.RenderTransformOrigin.X, contentControl.ActualHeight * contentControl.RenderTransformOrigin.Y)
            CenterPoint = contentControl.TranslatePoint(originalCenter, CurrentRoot)

            ' Getting current mouse position at the start of the drag.
            Dim currentPoint As Point = Mouse.GetPosition(CurrentRoot)
            Start = Point.Subtract(currentPoint, CenterPoint)

        End If
    End Sub

    Private Sub EndRotate()
        Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        If contentControl IsNot Nothing AndAlso CurrentRoot IsNot Nothing Then

            'Deltaangle and the item angle are added together so that if an object is rotated and then the thumbgroup rotated,
            'it retains the angle that the object was originally rotated to
            Dim newAngle As Double = ItemAngle + Math.Round(DeltaAngle, 0)
            If SnapToGrid Then
                ' Rounds to the nearest grid step. With an interval of 15, 37 becomes 30 and 38
                ' becomes 45. Math.Round rounds halves to even, so 22.5 gives 30 but 7.5 gives 0.
                newAngle = (Math.Round(newAngle / GridAdorner.GridIntervalValue)) * GridAdorner.GridIntervalValue
            End If

            'Special case to handle rotation of a skinny rectangle (only consider the currently selected item)
            If contentControl.GetType Is GetType(PlaceableMapItem) AndAlso (CType(contentControl, PlaceableMapItem).SelectedItem) IsNot Nothing Then
                Dim selectedStroke As Stroke
                selectedStroke = CType(CType(contentControl, PlaceableMapItem).SelectedItem, Stroke)
                Dim lastTransform As New Matrix
                ' Each delta first undoes the angle applied on the previous delta, then applies
                ' the full new angle. The stroke's points therefore always hold one net rotation
                ' from where the drag began, and repeated deltas don't stack. Both rotations pivot
                ' on SelectedItemCenter, captured once at drag start.
                lastTransform.RotateAt(-LastAngle, SelectedItemCenter.X, SelectedItemCenter.Y)
                ' False leaves the stylus tip shape unrotated; only the points move.
                selectedStroke.Transform(lastTransform, False)

                Dim currentTransform As New Matrix
                currentTransform.RotateAt(newAngle, SelectedItemCenter.X, SelectedItemCenter.Y)
                selectedStroke.Transform(currentTransform, False)

                ' Records the angle now baked into the stroke so the next delta can reverse
                ' exactly that amount.
                _LastAngle = newAngle
            End If

            ' Setting the angle of the object.
            RotateTransform.Angle = newAngle
            contentControl.InvalidateMeasure()
        End If
    End Sub

    Private Sub RotateCompleted()
        'Do the zeroing after the ungroup is complete (only when dragging is complete on all selected items) - otherwise the background thumb MovedThumb datacontext items get zeroed out
        'before the ungroup happens
        ItemAngle = 0
        RotateTransform.Angle = 0
        _LastAngle = 0

        'Special case to handle rotation of a skinny rectangle - Reset the coordinates of the rectangle
        Dim contentControl As FrameworkElement = TryCast(Me.DataContext, FrameworkElement)
        ' By now the stroke's points carry the rotation, so the control is moved and resized to
        ' the stroke's new bounds. For example, bounds at (10,20) sized 40x6 put the control at
        ' Left 10, Top 20, Width 40, Height 6.
        If TypeOf contentControl Is PlaceableMapItem AndAlso (CType(contentControl, PlaceableMapItem).SelectedItem) IsNot Nothing Then
        Dim selectedStroke As Stroke = CType(CType(contentControl, PlaceableMapItem).SelectedItem, Stroke)
        Canvas.SetTop(contentControl, selectedStroke.GetBounds.TopLeft.Y)
        Canvas.SetLeft(contentControl, selectedStroke.GetBounds.TopLeft.X)
        contentControl.Height = selectedStroke.GetBounds.BottomLeft.Y - selectedStroke.GetBounds.TopLeft.Y
        contentControl.Width = selectedStroke.GetBounds.TopRight.X - selectedStroke.GetBounds.TopLeft.X

        contentControl.InvalidateMeasure()
        End If
    End Sub

    Private Sub DetachGroupedThumbs()
        ' Removes all four handlers, including this one, so the thumb stops following group
        ' events.
        RemoveHandler ThumbGroup.BeginRotate, AddressOf GroupRotateBeginRotate
        RemoveHandler ThumbGroup.EndRotate, AddressOf EndRotate
        RemoveHandler ThumbGroup.RotateCompleted, AddressOf RotateCompleted
        RemoveHandler ThumbGroup.DetachGroupedThumbs, AddressOf DetachGroupedThumbs
    End Sub

    ''' <summary>
    ''' Rotates about the center of the stroke's current bounds by changing its points. Calls add
    ''' up, so a second call with 10 leaves a 20-degree turn.
    ''' </summary>
    Public Shared Sub RotateStroke(ByVal element As Stroke, ByVal newAngle As Double)
        Dim selectedStroke As Stroke = element
        Dim selectedItemBounds As Rect = selectedStroke.GetBounds
        Dim vectorX As Double = selectedItemBounds.TopRight.X - selectedItemBounds.TopLeft.X
        Dim vectorY As Double = selectedItemBounds.BottomLeft.Y - selectedItemBounds.TopLeft.Y
        Dim selectedItemCenter As New Point(selectedItemBounds.TopLeft.X + (vectorX / 2), selectedItemBounds.TopLeft.Y + (vectorY / 2))

        Dim currentTransform As New Matrix
        currentTransform.RotateAt(newAngle, selectedItemCenter.X, selectedItemCenter.Y)
        selectedStroke.Transform(currentTransform, False)
    End Sub
End Class

Public Class RotateThumbCursorConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim ret As Cursor = Cursors.Arrow
        Dim fe As FrameworkElement = TryCast(value, FrameworkElement)
        If fe IsNot Nothing Then
            Dim angle As Double = ValvivioMapThumb.RetrieveRotationAngle(fe) * 100

            angle = If(angle < 0, angle * (-1), angle)

            ' A parameter that names no handle, or a value that is not a FrameworkElement, leaves
            ' the arrow cursor.
            If parameter = "TopLine" Or parameter = "BottomLine" Then
                ret = Cursors.SizeNS
            ElseIf parameter = "LeftLine" Or parameter = "RightLine" Then
                ret = Cursors.SizeWE
            ElseIf parameter = "TopRight" Or parameter = "BottomLeft" Then
                ret = Cursors.SizeNESW
            ElseIf parameter = "TopLeft" Or parameter = "BottomRight" Then
                ret = Cursors.SizeNWSE
            End If

        End If

        Return ret
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Only one-way bindings are supported.
        Throw New NotImplementedException()
    End Function
End Class
