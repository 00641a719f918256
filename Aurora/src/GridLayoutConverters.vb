' Two converters for the layout editor. One maps a numeric width to a pixel-sized grid length and
' back. The other lets a group of toggle controls, each tagged with a layer name as parameter,
' show and set the active editor layer.
Imports System.Globalization
Imports System.Windows.Data

Public Class GridLengthConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The value is converted with CDbl, so numeric strings such as "150" also work and become
        ' a 150-pixel GridLength.
        Dim length As Double = CDbl(value)
        Return New GridLength(length)
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' stuff like "Auto" not currently supported
        Return CType(value, GridLength).Value
    End Function
End Class

Public Class LayerCheckedConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' True only for the control whose parameter names the current layer. Names are compared
        ' case-insensitively, so "devicelayer" matches EditorLayer.Device.
        Select Case CType(value, EditorLayer)
            Case EditorLayer.Device
                Return String.Compare(parameter, "DeviceLayer", True) = 0
            Case EditorLayer.Background
                Return String.Compare(parameter, "BackgroundLayer", True) = 0
            Case EditorLayer.Text
                Return String.Compare(parameter, "TextLayer", True) = 0
            Case Else
                Return False
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' When a control is switched on, its parameter is mapped back to the layer it stands for.
        If String.Compare(parameter, "DeviceLayer", True) = 0 Then
            Return EditorLayer.Device
        ElseIf String.Compare(parameter, "BackgroundLayer", True) = 0 Then
            Return EditorLayer.Background
        ElseIf String.Compare(parameter, "TextLayer", True) = 0 Then
            Return EditorLayer.Text
        End If
        ' A parameter naming no known layer gives -1 rather than an EditorLayer.
        Return -1
    End Function
End Class
