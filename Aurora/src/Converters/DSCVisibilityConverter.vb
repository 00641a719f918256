' A value converter that shows an element only for a Panel that is also an ICU and whose PanelType
' is not i1. Null values, non-Panel values, non-ICU panels and i1 ICUs collapse it.
Imports Valvivio.Enums
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Friend Class DSCVisibilityConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' TryCast gives Nothing for a non-Panel value, and the null check then sends it to
        ' Collapsed.
        Dim p = TryCast(value, Panel)
        If p IsNot Nothing AndAlso TypeOf p Is ICU AndAlso p.PanelType <> PanelType.i1 Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
