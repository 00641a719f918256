' Multi-binding converter that picks one of four localized captions for a card from two bound
' values: whether the card is the current one, and how many people use its number. The two values
' together choose the resource key, and the text is looked up on each evaluation.
Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.ResourceTools

Friend Class BESTCardCurrentlyText
    Implements IMultiValueConverter
    Public Function Convert(values() As Object, targetType As System.Type, parameter As Object, culture As CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert
        ' The binding must supply the flag first and the count second; both are converted
        ' implicitly from Object, so Nothing becomes False or 0.
        Dim currentCard As Boolean = values(0)
        Dim usedByCount As Integer = values(1)

        Dim CurrentString As String = String.Empty

        ' A count of exactly 1 picks the "used by" or "claimed by" text; any other count, 0
        ' included, picks the inactive text. For example, a current card with count 2 gives
        ' InactiveCardUsedBy.
        If currentCard Then
            'Checks if multiple people are using a card number
            If usedByCount = 1 Then
                CurrentString = LocalizationExtension.GetResource("CurrentCardUsedBy")
            Else
                CurrentString = LocalizationExtension.GetResource("InactiveCardUsedBy")
            End If
        Else
            If usedByCount = 1 Then
                CurrentString = LocalizationExtension.GetResource("CardNumberClaimedBy")
            Else
                CurrentString = LocalizationExtension.GetResource("InactiveCardClaimedBy")
            End If
        End If
        Return CurrentString
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As System.Type, parameter As Object, culture As CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
