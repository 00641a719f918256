' Multi-binding converter that returns True when its first two bound values are equal by
' Object.Equals and False otherwise. Any further values are ignored, and at least two are needed
' because values(0) and values(1) are indexed directly.
Imports System.Windows.Data

Namespace Converters
    Public Class LanguageConverter
        Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            If Object.Equals(values(0), values(1)) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return Nothing
        End Function

    End Class

End Namespace
