' Picks a column count from 1 to 4 for a given item count; converting back is not supported.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class ColumnCountConvert
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' CInt turns Nothing into 0 and throws for values it can't convert.
        Dim num = CInt(value)

        ' Examples: 0 or 1 give 1; 2 and 4 give 2; 3, 5, 6, 9 and 10 give 3; 7, 8 and 11 give 4.
        If num <= 1 Then
            Return 1
        ElseIf num Mod 2 = 0 AndAlso num <= 4 Then
            Return 2
        ElseIf num Mod 3 = 0 OrElse num Mod 5 = 0 Then
            Return 3
        Else
            Return 4
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

End Class
End Namespace
