' Converter that gives True only for a widget descriptor that is marked Visible and whose widget
' type is one of three status or operation widget classes.
Imports System.Globalization
Imports System.Windows.Data

Public Class EPlexWidgetVisibilityConverter : Implements IValueConverter
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If TypeOf (value) Is WidgetDescriptor Then
            Dim widgetDescriptor As WidgetDescriptor = CType(value, WidgetDescriptor)
            Dim widgetVisibility As Visibility = widgetDescriptor.Visibility
            Dim widgetType As Type = widgetDescriptor.WidgetType

            ' The type test is exact, so a subclass of a listed widget type gives False. The
            ' result is a Boolean, not a Visibility.
            Return (widgetType Is GetType(EPlexDoorStatusWidget) OrElse widgetType Is GetType(GatewayStatusWidget) OrElse widgetType Is GetType(EPlexOperationWidget)) AndAlso
                    (widgetVisibility = Visibility.Visible)
        End If

        ' Nothing or any value that is not a WidgetDescriptor gives False.
        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
