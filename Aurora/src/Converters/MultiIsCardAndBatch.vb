' Multi-binding form of the card-and-batch test: values(0) holds the credential type and values(1)
' supplies the CardFormat that the single-value version takes as its converter parameter. The
' converter parameter itself is not read. Missing, unset or non-convertible inputs give False, the
' listed card technologies give True, and Cip depends on the CardFormat having non-zero
' facility-code and card-number lengths.
Imports System.Windows.Data

Namespace Converters
    Public Class MultiIsCardAndBatch : Implements IMultiValueConverter
        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
            ' Guards the indexing below: fewer than two bound values gives False instead of an
            ' index error.
            If values.Count < 2 Then
                Return False
            End If

            Dim click = values(0)
            Dim parameterValue = values(1)

            ' WPF passes DependencyProperty.UnsetValue when a source binding has no value; that
            ' case, like Nothing, returns False before any cast is tried.
            If click Is Nothing OrElse click Is DependencyProperty.UnsetValue Then
                Return False
            End If

            Dim credentialType As Integer
            Try
                credentialType = CInt(click)
            Catch ex As InvalidCastException
                Return False
            End Try
            ' A number with no CredentialType member skips the Select and falls through to False.
            If [Enum].IsDefined(GetType(Enums.CredentialType), CType(credentialType, Enums.CredentialType)) Then
                Select Case CType(credentialType, Enums.CredentialType)
                    Case Enums.CredentialType.Edi, Enums.CredentialType.Tandel,
                        Enums.CredentialType.Prox, Enums.CredentialType.Wiegand,
                        Enums.CredentialType.XceedID, Enums.CredentialType.Parallel,
                        Enums.CredentialType.EA200, Enums.CredentialType.iBUTTON,
                        Enums.CredentialType.IndalaProx
                        Return True

                    Case Enums.CredentialType.Cip
                        ' The CardFormat comes from the second bound value, so the result updates
                        ' when that binding changes.
                        If parameterValue IsNot Nothing AndAlso TypeOf parameterValue Is CardFormat Then
                            Dim cardFormat As CardFormat = CType(parameterValue, CardFormat)
                            Return cardFormat.FacilityCodeLength > 0 AndAlso cardFormat.CardNumberLength > 0
                        Else
                            Return False
                        End If

                    Case Else
                End Select
            End If
            Return False
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            ' The converter is one-way; converting back throws.
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
