Imports System.Windows.Data

Namespace Converters
    Public Class IsPinOnly : Implements IValueConverter
        ''' <summary>
        ''' The whole reason why this converter had to be created was
        ''' in oder to change the visibility of the "Print Card" in 
        ''' the CardEarser's Action button. However, this method also 
        ''' changes the visibility by greying the Action button itself.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

            Dim credentialType As Integer
            Try
                credentialType = CInt(value)
            Catch ex As InvalidCastException
                Return Visibility.Collapsed
            End Try

            If [Enum].IsDefined(GetType(Enums.CredentialType), credentialType) Then
                Select Case value
                    Case Enums.CredentialType.PinOnly
                        Return Visibility.Collapsed
                    Case Else
                End Select
            End If
            Return Visibility.Visible
        End Function

        ''' <summary>
        ''' The result is ignored on the way back; the binding is meant to be one-way.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
