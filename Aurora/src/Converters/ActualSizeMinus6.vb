' Converts a numeric binding value to that value minus 6; values of 6 or less, and anything
' IsNumeric rejects, pass through unchanged.
Imports System.Windows.Data

Namespace Converters
    Public Class ActualSizeMinus6 : Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Late-bound comparison and subtraction: a value of 10 becomes 4, while 6 or a
            ' non-numeric string is returned as given.
            If IsNumeric(value) AndAlso value > 6 Then
                Return value - 6
            Else
                Return value
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
