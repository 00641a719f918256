' Multi-value converter that produces the label for a transaction item, given a device type and
' the item. It returns an empty string when a custom name exists for that device and transaction,
' or when any loaded custom name has the same transaction type. Otherwise it returns the item's
' Name. It is one-way only.
#Region " Imports "

Option Explicit On

Imports System.Globalization
Imports Valvivio.Enums
Imports System.Windows.Data

#End Region ' Imports

#Region " Converters "

Public Class TransactionName
    Implements IMultiValueConverter

#Region " TransactionName "

    Public Function Convert(ByVal values() As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' values(0) is the device enum and values(1) is the transaction item. A missing or
        ' wrong-typed second value leaves the result empty.
        Dim deviceEnum As [Enum] = TryCast(values(0), [Enum])
        Dim transactionEnumItem As TransactionEnumListItem = TryCast(values(1), TransactionEnumListItem)

        Dim result = String.Empty

        Dim foundtransactionName As Boolean

        If transactionEnumItem IsNot Nothing Then
            ' CustomNameExists returns a string, and a non-empty result means a name exists for
            ' this pair. Without a device enum this check is skipped.
            If deviceEnum IsNot Nothing Then result = CustomTransactionName.CustomNameExists(CType(deviceEnum, DeviceType), transactionEnumItem.TheEnum)

            If String.IsNullOrEmpty(result) Then
                ' With no names loaded, the item shows its display name.
                If ApplicationSettings.CustomTransactionNames IsNot Nothing Then
                    For i As Integer = 0 To ApplicationSettings.CustomTransactionNames.Count - 1
                        ' Matching uses only the transaction type's text and ignores the device.
                        ' For example, a custom name for transaction X on any device blanks item X
                        ' for every device.
                        If ApplicationSettings.CustomTransactionNames(i).TransactionType.ToString() = transactionEnumItem.TheEnum.ToString Then
                            foundtransactionName = True
                            Exit For
                        End If
                    Next
                    If foundtransactionName Then
                        result = String.Empty
                    Else
                        result = transactionEnumItem.Name
                    End If
                Else
                    result = transactionEnumItem.Name
                End If
            Else
                result = String.Empty
            End If
        End If

        Return result
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        ' Bindings using this converter must be one-way, because ConvertBack always throws.
        Throw New NotImplementedException
    End Function

#End Region

End Class

#End Region ' Converters
