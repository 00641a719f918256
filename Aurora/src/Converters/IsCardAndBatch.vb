' Returns a Boolean for a credential type value: True for a fixed set of card technologies, and
' for Cip True only when the converter parameter is a CardFormat whose FacilityCodeLength and
' CardNumberLength are both above zero. Values that cannot be cast to Integer, numbers with no
' CredentialType member and every other type give False.
Imports System.Windows.Data

Namespace Converters
    Public Class IsCardAndBatch : Implements IValueConverter
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            Dim credentialType As Integer
            Try
                ' CInt of Nothing gives 0, which then goes through the IsDefined check like any
                ' other number; only InvalidCastException is turned into False here.
                credentialType = CInt(value)
            Catch ex As InvalidCastException
                Return False
            End Try
            ' IsDefined rejects numbers that have no CredentialType member, so they skip the
            ' Select and return False.
            If [Enum].IsDefined(GetType(Enums.CredentialType), CType(credentialType, Enums.CredentialType)) Then
                Select Case CType(credentialType, Enums.CredentialType)
                    Case Enums.CredentialType.Edi, Enums.CredentialType.Tandel,
                        Enums.CredentialType.Prox, Enums.CredentialType.Wiegand,
                        Enums.CredentialType.XceedID, Enums.CredentialType.Parallel,
                        Enums.CredentialType.EA200, Enums.CredentialType.iBUTTON,
                        Enums.CredentialType.IndalaProx
                        Return True

                    Case Enums.CredentialType.Cip
                        ' For Cip the answer depends on the card format passed as the converter
                        ' parameter; a missing or differently typed parameter gives False.
                        If parameter IsNot Nothing AndAlso TypeOf parameter Is CardFormat Then
                            Dim cardFormat As CardFormat = CType(parameter, CardFormat)
                            Return cardFormat.FacilityCodeLength > 0 AndAlso cardFormat.CardNumberLength > 0
                        Else
                            Return False
                        End If

                    Case Else
                End Select
            End If
            Return False
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
