' Shows a print card only when the current thread's principal holds the CanPrint role and the
' bound value is not Nothing; in every other case the card is collapsed.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports System.Threading

Public Class PrintCardVisibilityConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (Thread.CurrentPrincipal.IsInRole("CanPrint") AndAlso value IsNot Nothing) Then
            Return Visibility.Visible
        End If

        Return Visibility.Collapsed
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' One-way only: writing back through the binding throws.
        Throw New InvalidOperationException()
    End Function
End Class
