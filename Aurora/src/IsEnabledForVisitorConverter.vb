Public Class IsEnabledForVisitorConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        ' Users outside the VisitorUser role are always enabled. For visitors the bound value
        ' decides, and Nothing counts as False.
        Return Not (Threading.Thread.CurrentPrincipal.IsInRole("VisitorUser")) OrElse CBool(value)
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
