' Chooses the default door group tab index from application settings, ignoring the bound value: 0
' when EPlex is visible, otherwise 1 when Best is, otherwise -1.
Imports System.Globalization
Imports System.Windows.Data

Public Class DefaultSelectedDoorGroupTabConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' EPlex is checked first, so when both settings are visible the result is 0.
        If ApplicationSettings.AppSettings.EPlexVisible Then
            Return 0
        ElseIf ApplicationSettings.AppSettings.BestVisible Then
            Return 1
        Else
            Return -1
        End If
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
