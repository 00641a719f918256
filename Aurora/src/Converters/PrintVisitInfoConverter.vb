' Combines a person and a visit from a multi-binding into one AttendeeVisitPrintInfo object. Each
' value goes through TryCast, so a wrong type or unset value reaches the constructor as Nothing;
' converting back throws.
Imports System.Windows.Data

Namespace Converters
    Public Class PrintVisitInfoConverter
        Implements IMultiValueConverter

        Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert

            Dim info As New Valvivio.AttendeeVisitPrintInfo(TryCast(values(0), Person), TryCast(values(1), Visit))
            Return info
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotImplementedException
        End Function
    End Class
End Namespace
