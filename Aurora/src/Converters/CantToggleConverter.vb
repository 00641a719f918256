' WPF converter that returns True only for an IntrusionPartition whose Number is above 8; null and
' any other type give False.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class CantToggleConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim thing As IntrusionPartition = TryCast(value, IntrusionPartition)
        If thing Is Nothing Then Return False
        ' Example: Number 9 gives True, Number 8 gives False.
        If thing.Number > 8 Then Return True
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back ignores its input and returns True.
        Return True
    End Function
End Class
End Namespace
