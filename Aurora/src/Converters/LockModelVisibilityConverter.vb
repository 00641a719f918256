' Shows or enables an element for a group of lock models that includes EPlex7900 and hides it for
' other models, returning Visibility for a Visibility target and a Boolean for any other.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Friend Class LockModelVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Select Case value
            ' Adding a model here widens what is shown. EPlex7900VisibilityConverter checks
            ' EPlex7900 alone.
            Case EPlexLocks.DutyOut_OneClick, EPlexLocks.DutyOut_TwoClick, EPlexLocks.Cylindrical, EPlexLocks.EPlex7900
                ' A nullable Boolean or other target type is not matched exactly and falls to Case
                ' Else, which returns a Boolean.
                Select Case targetType
                    Case GetType(Boolean) : Return True
                    Case GetType(Visibility) : Return Visibility.Visible
                    Case Else : Return True
                End Select
            Case Else
                ' Other lock models land here and are hidden.
                Select Case targetType
                    Case GetType(Boolean) : Return False
                    Case GetType(Visibility) : Return Visibility.Collapsed
                    Case Else : Return False

                End Select
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
