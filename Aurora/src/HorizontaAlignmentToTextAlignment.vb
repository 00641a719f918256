Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Turns a HorizontalAlignment into the TextAlignment of the same name, so an element's alignment
''' can drive a text property through a binding.
''' </summary>
Public Class HorizontaAlignmentToTextAlignment
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Left is returned for Nothing or for any value that is not a HorizontalAlignment.
        Dim output As TextAlignment = TextAlignment.Left
        If TypeOf value Is HorizontalAlignment Then
            ' Each of the four named HorizontalAlignment members has a case; a numeric value
            ' outside them matches none and keeps Left. For example, HorizontalAlignment.Right
            ' gives TextAlignment.Right.
            Select Case CType(value, HorizontalAlignment)
                Case HorizontalAlignment.Center
                    output = TextAlignment.Center
                Case HorizontalAlignment.Left
                    output = TextAlignment.Left
                Case HorizontalAlignment.Right
                    output = TextAlignment.Right
                Case HorizontalAlignment.Stretch
                    ' Stretch becomes Justify, the text alignment that fills the whole width.
                    output = TextAlignment.Justify
            End Select
        End If

        ' The result is always a TextAlignment; targetType, parameter and culture are not read.
        Return output
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' A binding that pushes values back to its source reaches this line and throws.
        Throw New NotImplementedException
    End Function

End Class
