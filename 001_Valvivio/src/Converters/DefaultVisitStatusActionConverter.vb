Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
    Public Class DefaultVisitStatusActionConverter
        Implements IValueConverter

        ''' <summary>
        ''' Suggests the next step: Scheduled or NotIn go to Arrived, and Arrived goes to Left. Any
        ''' other status or type gives Nothing, meaning no default action.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
            If TypeOf value Is VisitStatus Then
                Select Case value
                    Case VisitStatus.Scheduled, VisitStatus.NotIn
                        Return VisitStatus.Arrived
                    Case VisitStatus.Arrived
                        Return VisitStatus.Left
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
