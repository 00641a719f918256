' Mirror of EPlex7900VisibilityConverter: hides or disables an element when the bound lock is
' EPlexLocks.EPlex7900 and shows or enables it for other lock models.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Friend Class InvertedEPlex7900VisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case value
            Case EPlexLocks.EPlex7900
                ' Visibility targets get Collapsed; Boolean and any other target type get False.
                Select Case targetType
                    Case GetType(Boolean) : Return False
                    Case GetType(Visibility) : Return Visibility.Collapsed
                    Case Else : Return False
                End Select
            Case Else
                ' Other lock models reach this branch and are shown.
                Select Case targetType
                    Case GetType(Boolean) : Return True
                    Case GetType(Visibility) : Return Visibility.Visible
                    Case Else : Return True
                End Select
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' Converting back ignores its input and returns True.
        Return True
    End Function
End Class
End Namespace
