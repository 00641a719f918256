' Multi-binding converter that returns True when a transaction type is not yet assigned. It checks
' the device in values(1) first and falls back to the panel in values(0). Both checks go through
' CheckIfDeviceTransactionExists, and an empty result counts as unused.
Imports System.Globalization
Imports System.Windows.Data
Imports System.ComponentModel.DataAnnotations

Public Class DeviceTransactionTypeIsNotUsed : Implements IMultiValueConverter

    Public Function Convert(ByVal values() As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IMultiValueConverter.Convert

        Dim panel As Panel = TryCast(values(0), Panel)
        Dim device As Device = TryCast(values(1), Device)
        Dim item As [Enum] = TryCast(values(2), [Enum])

        Dim result As String = String.Empty

        If item IsNot Nothing Then

            If device IsNot Nothing Then
                result = DeviceTransaction.CheckIfDeviceTransactionExists(device, item)
            Else
                If panel IsNot Nothing Then
                    result = DeviceTransaction.CheckIfDeviceTransactionExists(panel, item)
                End If
            End If

        End If

        ' If values(2) is not an Enum, or neither a device nor a panel is supplied, the result
        ' stays empty and True is returned.
        Return String.IsNullOrEmpty(result)

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetTypes() As System.Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object() Implements System.Windows.Data.IMultiValueConverter.ConvertBack
        ' One-way converter only: ConvertBack throws.
        Throw New NotImplementedException
    End Function
End Class
