' Shows or enables an element only when the bound value is CardFormatTypes.MagneticStripe; unlike
' IsMagneticStripeCardFormatConverter it does not read FormatType from a CardFormat object.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Friend Class MagneticStripeCardFormatVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case value
            Case CardFormatTypes.MagneticStripe
                ' Visibility targets get Visible; Boolean and any other target type get True.
                Select Case targetType
                    Case GetType(Boolean) : Return True
                    Case GetType(Visibility) : Return Visibility.Visible
                    Case Else : Return True
                End Select
            Case Else
                ' Other format types are hidden.
                Select Case targetType
                    Case GetType(Boolean) : Return False
                    Case GetType(Visibility) : Return Visibility.Collapsed
                    Case Else : Return False
                End Select
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back ignores its input and returns True.
        Return True
    End Function
End Class
End Namespace
