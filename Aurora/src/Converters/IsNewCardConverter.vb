Imports System.Windows.Data

Namespace Converters
    ''' <summary>
    ''' Maps a credential's IsNew flag to Visible or True for a new credential, and to Collapsed or
    ''' False otherwise.
    ''' </summary>
    Public Class IsNewCardConverter
        Implements IValueConverter
        ''' <summary>
        ''' Convert from credential site view model to bool
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Anything that is not a CredentialSiteViewModel, Nothing included, gets the same
            ' result as an existing credential.
            If TypeOf value Is CredentialSiteViewModel Then
                If Not CType(value, CredentialSiteViewModel).Credential.IsNew Then
                    ' The binding's target type picks the result type, so one converter serves
                    ' both Visibility and Boolean bindings; any other target type gets a Boolean.
                    If targetType Is GetType(Visibility) Then
                        Return Visibility.Collapsed
                    Else
                        Return False
                    End If
                Else
                    If targetType Is GetType(Visibility) Then
                        Return Visibility.Visible
                    Else
                        Return True
                    End If
                End If
            Else
                If targetType Is GetType(Visibility) Then
                    Return Visibility.Collapsed
                Else
                    Return False
                End If
            End If
        End Function

        ''' <summary>
        ''' One-way only.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' A binding that writes back to its source, such as a TwoWay binding, raises this
            ' exception.
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
