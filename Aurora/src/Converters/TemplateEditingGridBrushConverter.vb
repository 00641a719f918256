Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Media

Namespace Converters
''' <summary>
''' The template editing space's background (Aurora.xaml, TemplateEditingSpaceBackground): the bound
''' brush, the scroll viewer's background, tiled in square cells whose side is the ConverterParameter
''' (7.5), each cell outlined so the space shows a grid. With no usable cell size the bound brush is
''' returned as it is, and with no brush the cells are white.
''' </summary>
Public Class TemplateEditingGridBrushConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim background As Brush = If(TryCast(value, Brush), Brushes.White)
        Dim cellSize As Double
        If parameter Is Nothing OrElse Not Double.TryParse(parameter.ToString.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, cellSize) OrElse cellSize <= 0 Then
            Return background
        End If

        Dim cell As New RectangleGeometry(New Rect(0, 0, cellSize, cellSize))
        Dim drawing As New DrawingGroup()
        drawing.Children.Add(New GeometryDrawing(background, Nothing, cell))
        drawing.Children.Add(New GeometryDrawing(Nothing, New Pen(Brushes.LightGray, 0.5), cell))

        Dim gridBrush As New DrawingBrush(drawing)
        gridBrush.TileMode = TileMode.Tile
        gridBrush.Viewport = New Rect(0, 0, cellSize, cellSize)
        gridBrush.ViewportUnits = BrushMappingMode.Absolute
        gridBrush.Viewbox = New Rect(0, 0, cellSize, cellSize)
        gridBrush.ViewboxUnits = BrushMappingMode.Absolute
        Return gridBrush
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
End Namespace
