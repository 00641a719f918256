' Draws a square grid over the adorned element. Lines are spaced GridIntervalValue
' device-independent units apart and cover the element's rendered size. Each line is drawn twice:
' first with a shadow pen, then with the coloured pen on top.
Imports System.Windows
Imports System.Windows.Documents
Imports System.Windows.Media

Public Class GridAdorner
    Inherits Adorner

    Private _colorX As Color = Colors.White
    Private _colorY As Color = Colors.White
    Private _colorShadow As Color = Colors.Black
    Private _lineThickness As Double = 0.4
    Private _shadowLineThickness As Double = 0.5

    ''' <summary>
    ''' Shared by every GridAdorner, so changing it changes the spacing of all grids on their next
    ''' render. It must be positive for the drawing loops to advance.
    ''' </summary>
    Public Shared GridIntervalValue As Integer = 10

    Public Sub New(adornedElement As UIElement)
        MyBase.New(adornedElement)
        ' Mouse input passes through the grid to the element underneath.
        Me.IsHitTestVisible = False
        Me.SnapsToDevicePixels = True
    End Sub

    Public Sub New(adornedElement As UIElement, horizontalLineColor As Color, verticalLineColor As Color, shadowColor As Color)
        MyBase.New(adornedElement)
        _colorX = horizontalLineColor
        _colorY = verticalLineColor
        _colorShadow = shadowColor
        Me.IsHitTestVisible = False
        Me.SnapsToDevicePixels = True
    End Sub

    Public Sub New(adornedElement As UIElement, horizontalLineColor As Color, verticalLineColor As Color, shadowColor As Color, lineThickness As Double, shadowLineThickness As Double)
        ' Reuses the colour constructor, then replaces the default thicknesses of 0.4 and 0.5.
        Me.New(adornedElement, horizontalLineColor, verticalLineColor, shadowColor)
        _lineThickness = lineThickness
        _shadowLineThickness = shadowLineThickness
    End Sub

    Protected Overrides Sub OnRender(drawingContext As DrawingContext)
        MyBase.OnRender(drawingContext)

        ' The rectangle starts at the adorner's origin, so its width and height equal the
        ' element's RenderSize.
        Dim adornedElementRect As New Rect(AdornedElement.RenderSize)
        Dim penX As New Pen(New SolidColorBrush(_colorX), _lineThickness)
        Dim penY As New Pen(New SolidColorBrush(_colorY), _lineThickness)
        Dim shadowPenX As New Pen(New SolidColorBrush(_colorShadow), _shadowLineThickness)
        Dim shadowPenY As New Pen(New SolidColorBrush(_colorShadow), _shadowLineThickness)

        Dim width As Double = adornedElementRect.TopRight.X - adornedElementRect.TopLeft.X
        Dim height As Double = adornedElementRect.BottomLeft.Y - adornedElementRect.TopLeft.Y

        Dim x As Integer
        ' penX draws the vertical lines, one at each x step. For a width of 35 and an interval of
        ' 10, lines fall at x = 0, 10, 20 and 30. The far edge gets a line only when the width is
        ' a multiple of the interval.
        For x = 0 To CInt(width) Step GridIntervalValue
            ' The shadow line is drawn first and is 0.1 wider with the defaults, so it shows as a
            ' thin outline around the coloured line drawn over it.
            drawingContext.DrawLine(shadowPenX, New Point(adornedElementRect.TopLeft.X + x, adornedElementRect.TopLeft.Y), New Point(adornedElementRect.BottomLeft.X + x, adornedElementRect.BottomLeft.Y))
            drawingContext.DrawLine(penX, New Point(adornedElementRect.TopLeft.X + x, adornedElementRect.TopLeft.Y), New Point(adornedElementRect.BottomLeft.X + x, adornedElementRect.BottomLeft.Y))
        Next

        ' penY draws the horizontal lines, one at each y step, in the same way as the vertical
        ' pass.
        For y As Integer = 0 To CInt(height) Step GridIntervalValue
            drawingContext.DrawLine(shadowPenY, New Point(adornedElementRect.TopLeft.X, adornedElementRect.TopLeft.Y + y), New Point(adornedElementRect.TopRight.X, adornedElementRect.TopRight.Y + y))
            drawingContext.DrawLine(penY, New Point(adornedElementRect.TopLeft.X, adornedElementRect.TopLeft.Y + y), New Point(adornedElementRect.TopRight.X, adornedElementRect.TopRight.Y + y))
        Next
    End Sub

End Class
