' A value converter that uses the same test as the DSC converter but also collapses i3 panels. An
' element is visible only for an ICU Panel whose PanelType is neither i1 nor i3.
Imports Valvivio.Enums
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Friend Class ICUUsersUploadVisibilityConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim p = TryCast(value, Panel)
        ' For example, an ICU panel of type i3 is Collapsed here but Visible under the DSC
        ' converter.
        If p IsNot Nothing AndAlso TypeOf p Is ICU AndAlso p.PanelType <> PanelType.i3 AndAlso p.PanelType <> PanelType.i1 Then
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
