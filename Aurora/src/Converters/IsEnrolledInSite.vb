' Shows a credential's enrollment on a site as a Boolean by reading IsEnrolled from a
' CredentialSiteViewModel.
Imports System.Windows.Data

Namespace Converters
    Public Class IsEnrolledInSite : Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim credentialOnSite As CredentialSiteViewModel
            ' TryCast gives Nothing for a wrong type, so both a Nothing input and unrelated
            ' objects end up as False.
            credentialOnSite = TryCast(value, CredentialSiteViewModel)
            If credentialOnSite Is Nothing Then
                'Not the proper type of object
                Return False
            End If

            Return credentialOnSite.IsEnrolled
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
