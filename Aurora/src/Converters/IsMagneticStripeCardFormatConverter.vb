' Shows or enables an element when the bound card format type is MagneticStripe, reading it from a
' CardFormat's FormatType or taking a CardFormatTypes value directly;
' InvertedMagneticStripeCardFormatVisibilityConverter gives the opposite answer.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Friend Class IsMagneticStripeCardFormatConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Assigned only by the two branches below; every other value returns before it is read.
        Dim selectedFormat As CardFormatTypes
        If TypeOf value Is CardFormat Then
            selectedFormat = DirectCast(value, CardFormat).FormatType
        ElseIf TypeOf value Is CardFormatTypes Then
            selectedFormat = CType(value, CardFormatTypes)
        Else
            ' Nothing and values of other types are hidden, since no format type can be read from
            ' them.
            Select Case targetType
                Case GetType(Boolean) : Return False
                Case GetType(Visibility) : Return Visibility.Collapsed
                Case Else : Return False
            End Select
        End If

        ' Only MagneticStripe returns here; other format types fall through to the hidden result
        ' below.
        Select Case selectedFormat
            Case CardFormatTypes.MagneticStripe
                Select Case targetType
                    Case GetType(Boolean) : Return True
                    Case GetType(Visibility) : Return Visibility.Visible
                    Case Else : Return True
                End Select
        End Select

        Select Case targetType
            Case GetType(Boolean) : Return False
            Case GetType(Visibility) : Return Visibility.Collapsed
            Case Else : Return False
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
