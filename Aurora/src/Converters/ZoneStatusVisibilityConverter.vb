Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
''' <summary>
''' Binding converter that shows an IntrusionZone only when its parent panel is ZKAXPanel or ZKAXII
''' and its Status is nonzero; everything else, including non-zone values, returns Collapsed.
''' </summary>
Public Class ZoneStatusVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim zone As IntrusionZone
        If TypeOf value Is IntrusionZone Then
            zone = CType(value, IntrusionZone)
            ' Parent must be a Panel for DirectCast to succeed.
            If DirectCast(zone.Parent, Panel).PanelType = PanelType.ZKAXPanel Or DirectCast(zone.Parent, Panel).PanelType = PanelType.ZKAXII Then
                ' Status is compared by its integer value, so any nonzero status shows the zone.
                If CInt(zone.Status) <> 0 Then Return Visibility.Visible
                Return Visibility.Collapsed
            End If
            Return Visibility.Collapsed
        End If
        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

End Namespace
