Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
    Public Class DefaultVisitStatusActionConverter
        Implements IValueConverter

        ''' <summary>
        ''' Suggests the next step: Expected or DelayedArrival go to Arrived, and Arrived goes to Departed. Any
        ''' other status or type gives Nothing, meaning no default action.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is VisitStatus Then
                Select Case value
                    Case VisitStatus.Expected, VisitStatus.DelayedArrival
                        Return VisitStatus.Arrived
                    Case VisitStatus.Arrived
                        Return VisitStatus.Departed
                    Case Else
                End Select
            End If
            Return Nothing
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return True
        End Function
    End Class
End Namespace
