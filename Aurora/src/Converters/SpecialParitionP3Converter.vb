Imports System.Windows.Data

Namespace Converters
    Public Class SpecialParitionP3Converter
        Implements IValueConverter

        ''' <summary>
        ''' Convert the given partition to a bool. In the EditReaderType View, any partition
        ''' that has 9 or higher as partition ID cannot be an offline/online toggle. It
        ''' cannot be toggled online or offline
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            ' Partitions numbered 1 to 8 may be toggled, so 8 gives True and 9 gives False.
            ' Anything that is not a partition, including Nothing, gives True.
            Dim lPartition As IntrusionPartition = TryCast(value, IntrusionPartition)
            If Not lPartition Is Nothing Then
                If lPartition.Number > 8 Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
