' A value converter that shows an element only when the bound value is not an ICU and the current
' thread's principal is in the "Master" role; every other case collapses it.
Imports Valvivio.Enums
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Friend Class DRVisibilityConverter
    Implements IValueConverter

    Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' A null value passes the ICU test, so it is Visible for a Master user.
        If Not TypeOf value Is ICU AndAlso Thread.CurrentPrincipal.IsInRole("Master") Then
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
