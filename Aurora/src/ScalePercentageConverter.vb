' Converts a fractional scale to a percentage string for display, and converts the percentage text
' back to a fraction.
Imports System.Globalization
Imports System.Windows.Data

Public Class ScalePercentageConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Late-bound multiplication: a value of 0.75 becomes "75". The culture argument is not
        ' used.
        Return (value * 100).ToString()
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' "75" parses to 75 and returns 0.75. Text that is not a number makes Double.Parse throw.
        Return Double.Parse(CStr(value)) / 100.0
    End Function

End Class
