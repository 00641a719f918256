Imports System.Windows.Data

''' <summary>
''' One-way: ConverterParameter is the index of the holiday whose period list is returned.
''' </summary>
Public Class HolidayTimesConverter
    Implements System.Windows.Data.IValueConverter

    ' Convert from a binding of a list of day time periods to an item in that list by its numeric string
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim HolidayNumeric As Integer
        ' A parameter that isn't an integer string makes the result Nothing.
        Dim ValidIndex As Boolean = Integer.TryParse(parameter, HolidayNumeric)

        ' The index is not range-checked; "0" returns the first inner list, and it must be below
        ' the list count.
        If TypeOf value Is List(Of List(Of TimePeriod)) And ValidIndex = True Then
            Return (CType(value, List(Of List(Of TimePeriod)))(HolidayNumeric))
        End If

        ' Default value
        Return Nothing

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class

''' <summary>
''' Returns 0 when the value has the wrong type, the parameter isn't an integer, or the selected
''' entry is Nothing.
''' </summary>
Public Class HolidayTimesCountConverter
    Implements System.Windows.Data.IValueConverter

    ' Convert from a binding of a list of day time periods to the item count
    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        Dim HolidayNumeric As Integer
        Dim ValidIndex As Boolean = Integer.TryParse(parameter, HolidayNumeric)

        If TypeOf value Is List(Of List(Of TimePeriod)) And ValidIndex = True Then

            Dim HolidayItemList As List(Of TimePeriod) = (CType(value, List(Of List(Of TimePeriod)))(HolidayNumeric))
            If HolidayItemList IsNot Nothing Then
                Return HolidayItemList.Count
            End If

        End If

        ' Default value
        Return 0

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return Nothing
    End Function

End Class
