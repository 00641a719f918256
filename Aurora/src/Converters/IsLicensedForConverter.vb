' Shows or enables an element according to whether SoftwareRegistration licenses the feature named
' in the converter parameter; the bound value itself is not used.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Public Class IsLicensedForConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim bool = False
        ' Nothing is not a String, so a missing parameter throws here rather than counting as
        ' licensed.
        If Not TypeOf parameter Is String Then Throw New ArgumentException("Invalid argument type provided. Parameter must be a string.")

        ' An empty or whitespace-only string skips the license lookup and gives True.
        If parameter Is Nothing OrElse String.IsNullOrWhiteSpace(parameter) Then
            bool = True
        Else
            bool = SoftwareRegistration.IsLicensedFor(CStr(parameter))
        End If

        Select Case targetType
            Case GetType(Visibility) : Return If(bool, Visibility.Visible, Visibility.Collapsed)
            Case GetType(Boolean) : Return bool
            Case Else : Return bool
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
