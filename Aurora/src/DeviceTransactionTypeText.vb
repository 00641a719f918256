' Multi-binding converter that builds the label for a transaction list item. It shows the item's
' name and appends the result of CheckIfDeviceTransactionExists when that result is non-empty. The
' device in values(1) is checked before the panel in values(0).
Imports System.Globalization
Imports System.Windows.Data
Imports System.ComponentModel.DataAnnotations

Public Class DeviceTransactionTypeText
    Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        Dim panel As Panel = TryCast(values(0), Panel)
        Dim device As Device = TryCast(values(1), Device)
        Dim item As TransactionEnumListItem = TryCast(values(2), TransactionEnumListItem)

        Dim result As String = String.Empty

        If item IsNot Nothing Then

            If device IsNot Nothing Then
                result = DeviceTransaction.CheckIfDeviceTransactionExists(device, item.TheEnum)
            Else
                If panel IsNot Nothing Then
                    result = DeviceTransaction.CheckIfDeviceTransactionExists(panel, item.TheEnum)
                End If
            End If

            ' An empty result means the type is unused, so the label is just the name.
            If String.IsNullOrEmpty(result) Then
                result = item.Name
            Else
                ' For example, the name "A" and the result "B" give "A: B".
                result = String.Format("{0}: {1}", item.Name, result)
            End If

        End If

        ' Returns an empty string when values(2) is not a TransactionEnumListItem.
        Return result

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function


End Class
