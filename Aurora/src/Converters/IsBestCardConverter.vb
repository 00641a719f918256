' Shows or enables an element when a card format can be found on the bound value: a Credential's
' CardFormat, the CardFormat of a CredentialSettingsBySite's Credential, or a CardFormat itself.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
Friend Class IsBestCardConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim selectedFormat As CardFormat = Nothing
        ' Any other value, including Nothing, leaves selectedFormat Nothing and gives the hidden
        ' result.
        If TypeOf value Is Credential Then
            selectedFormat = DirectCast(value, Credential).CardFormat
        ElseIf TypeOf value Is CredentialSettingsBySite Then
            ' Without this check a settings object with no Credential would throw
            ' NullReferenceException; here it is simply hidden.
            If (DirectCast(value, CredentialSettingsBySite).Credential IsNot Nothing) Then
                selectedFormat = DirectCast(value, CredentialSettingsBySite).Credential.CardFormat
            End If
        ElseIf TypeOf value Is CardFormat Then
            selectedFormat = (DirectCast(value, CardFormat))
        End If

        If selectedFormat IsNot Nothing Then
            ' Visibility targets get Visible; Boolean and any other target type get True.
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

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
