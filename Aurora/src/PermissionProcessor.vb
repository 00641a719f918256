Imports System.Globalization
Imports System.Threading
Imports System.Windows.Data

''' <summary>
''' The signed-in user's permissions as the numbers (1 allowed, 0 not) that the action setup
''' screens bind to; actions are part of the event settings.
''' </summary>
Public Class PermissionProcessor

    Public Shared ReadOnly Property Current As New PermissionProcessor

    Public ReadOnly Property ActionsAllowed As Integer
        Get
            Return If(Thread.CurrentPrincipal IsNot Nothing AndAlso Thread.CurrentPrincipal.IsInRole("Edit-EventSettings"), 1, 0)
        End Get
    End Property

End Class

''' <summary>Converters for the numbers of PermissionProcessor.</summary>
Public NotInheritable Class PermissionConverters

    Private Sub New()
    End Sub

    ''' <summary>1 gives True, anything else False.</summary>
    Public Shared ReadOnly Property OneZeroToTrueFalse As IValueConverter = New OneZeroConverter()

    Private Class OneZeroConverter
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Return value IsNot Nothing AndAlso System.Convert.ToInt32(value, CultureInfo.InvariantCulture) = 1
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Return If(CBool(value), 1, 0)
        End Function
    End Class

End Class
