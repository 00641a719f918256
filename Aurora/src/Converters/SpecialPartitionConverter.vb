' Returns False for an IntrusionPartition numbered above 8 and True for lower numbers, null or any
' other value, the reverse of CantToggleConverter for partitions.
Imports System.Globalization
Imports System.Windows.Data

Namespace Converters
Public Class SpecialPartitionConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim thing As IntrusionPartition = TryCast(value, IntrusionPartition)
        If thing IsNot Nothing Then
            ' Example: Number 9 gives False, Number 8 gives True.
            If thing.Number > 8 Then Return False
            Return True
        End If
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
