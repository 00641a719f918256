' Converts a reader list into a Boolean for WPF bindings: True when at least one reader has
' AntiPassback set, otherwise False. ConvertBack ignores its input and returns True.
Imports System.Globalization
Imports System.Windows.Data

Class AntipassbackEnabledConverter
    Implements IValueConverter

    Public Function Convert(value As Object,
                            targetType As Type,
                            parameter As Object,
                            culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' DirectCast throws InvalidCastException if the bound value is not a ReaderList.
        Dim readers = DirectCast(value, ReaderList)
        Dim antipassbackReaders = From r In readers
                                  Where r.AntiPassback
                                  Select r
        ' Count runs the whole filtered query.
        If antipassbackReaders.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    Public Function ConvertBack(value As Object,
                                targetType As Type,
                                parameter As Object,
                                culture As CultureInfo) As Object Implements IValueConverter.ConvertBack

        Return True

    End Function
End Class
