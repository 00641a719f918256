Public Class WorkingSitesCountImageConverter : Implements IValueConverter
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert

        If (TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal) AndAlso
            (Threading.Thread.CurrentPrincipal.Identity.IsAuthenticated) Then

            Dim res As System.Drawing.Bitmap
            Dim image As ValvivioImage = Nothing

            ' The orange image marks a selection whose count differs from the user's enrolled
            ' sites; an equal count shows the normal menu image. value.count is read
            ' late-bound.
            If (value.count <> DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Count) Then
                res = CType(ResourceTools.LocalizationExtension.GetResource("OrangeMenuImage", Nothing), System.Drawing.Bitmap)
            Else
                res = CType(ResourceTools.LocalizationExtension.GetResource("MenuImage", Nothing), System.Drawing.Bitmap)
            End If
            Return New ImageSourceConverter().Convert(res, targetType, parameter, culture)
        End If

        ' Without an authenticated ValvivioPrincipal no image is shown.
        Return Nothing

    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotSupportedException
    End Function

End Class
