' Shows a numeric relay value, replacing 255 with the localized DoorRelayFollower text and passing
' other numbers through unchanged. Non-numeric input gives Nothing, and ConvertBack returns True
' whatever it is given.
Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.ResourceTools

Friend Class DoorRelayFollowerConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If Not IsNumeric(value) Then Return Nothing

        ' The Object is compared late-bound, so a numeric string such as "255" also matches.
        If value = 255 Then
            Return LocalizationExtension.GetResource("DoorRelayFollower", Nothing)
        Else
            Return value
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
