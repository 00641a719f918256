Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' False only for TimeZone.NotApplicable. Every other time zone, and Nothing or non-TimeZone
''' values, give True.
''' </summary>
Public Class TimeZoneModeReadOnlyConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        '' rough hack to prevent editing the basic operational modes if the user assigns a proper timezone
        Dim thing As TimeZone = TryCast(value, TimeZone)
        ' Nothing and non-TimeZone values skip this test and return True.
        If thing IsNot Nothing Then
            If Equals(thing, TimeZone.NotApplicable) Then Return False
        End If
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
