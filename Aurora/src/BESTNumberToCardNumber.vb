' Multi-binding converter that shows a stored BEST card number in the layout of its card format,
' followed by the format's name in brackets. When no format matches the bound ID, the raw value is
' returned.
Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.ResourceTools

Public Class BESTNumberToCardNumber
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' values(0) is read twice, as text for the fallback and as an Integer for building the
        ' number, so it must convert to a number even when no format is found.
        Dim dataIn As String = values(0)
        Dim cardNo As Integer = values(0)
        Dim cardFormatId As Guid = values(1)
        Dim cardFormat = ApplicationSettings.CardFormats.FirstOrDefault(Function(f) f.ID = cardFormatId)
        If cardFormat IsNot Nothing Then
            dataIn = Credential.ConstructCardNumber(Enums.CredentialType.BEST, cardFormat, cardFormat.FacilityCode, cardNo.ToString)
            ' Periods are stripped from the built number before the format name is appended in
            ' parentheses.
            dataIn = dataIn.Replace(".", String.Empty)
            dataIn = String.Format("{0} ({1})", dataIn, cardFormat.Name)
        End If
        Return dataIn
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
