' Picks a color name for a health problem from its severity value.
Imports System.Windows.Data
Imports System.Globalization
Imports System.Windows


Public Class HealthProblemSeverityColorConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        ' severity is read late-bound, so any object with that member works; value must not be
        ' Nothing.
        Select Case value.severity
            Case 1
                Return "Yellow" 'warning
            Case 10
                Return "Red" 'error
            Case Else
                ' Every severity other than 1 and 10 falls here, including 0 and negative values.
                Return "Blue" 'info
        End Select
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New System.NotImplementedException()
    End Function
End Class
