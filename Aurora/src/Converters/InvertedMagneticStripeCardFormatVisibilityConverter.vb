' Hides an element when the bound card format type is MagneticStripe and shows it otherwise,
' reading the type from a CardFormat's FormatType or taking a CardFormatTypes value directly.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Friend Class InvertedMagneticStripeCardFormatVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' selectedFormat is only read after one of the two branches below assigns it; every other
        ' value returns first.
        Dim selectedFormat As CardFormatTypes
        If TypeOf value Is CardFormat Then
            selectedFormat = DirectCast(value, CardFormat).FormatType
        ElseIf TypeOf value Is CardFormatTypes Then
            selectedFormat = CType(value, CardFormatTypes)
        Else
            ' Nothing and values of other types are shown, since no format type can be read from
            ' them.
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

        ' Only MagneticStripe returns here; every other format type falls through to the shown
        ' result below.
        Select Case selectedFormat
            Case CardFormatTypes.MagneticStripe
                Select Case targetType
                    Case GetType(Boolean) : Return False
                    Case GetType(Visibility) : Return Visibility.Collapsed
                    Case Else : Return False
                End Select
        End Select

        Select Case targetType
            Case GetType(Boolean) : Return True
            Case GetType(Visibility) : Return Visibility.Visible
            Case Else : Return True
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
