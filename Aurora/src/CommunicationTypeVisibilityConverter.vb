Imports System.Globalization
Imports System.Windows.Data

Friend Class CommunicationTypeVisibilityConverter : Implements IValueConverter

    ''' <summary>
    ''' Accepts either a PanelViewModel, which is unwrapped to its Panel, or a Panel itself. Any
    ''' other value is Collapsed. Always returns a Visibility, whatever targetType is.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim panel As Panel

        If TypeOf (value) Is PanelViewModel Then
            panel = DirectCast(value, PanelViewModel).Panel
        ElseIf TypeOf (value) Is Panel Then
            panel = DirectCast(value, Panel)
        Else
            Return Visibility.Collapsed
        End If

        'if a0_RS485 ever needs communication type selection again we will need to add and check for the RS485 port, though more tweaks will be needed as well 2019-04-23
        If Not (TypeOf (panel) IsNot ICU AndAlso panel.PanelType <> Enums.PanelType.KONE AndAlso panel.PanelType <> Enums.PanelType.TKE AndAlso panel.PanelType <> Enums.PanelType.KC AndAlso
            panel.PanelType <> Enums.PanelType.ARC) OrElse panel.PanelType = Enums.PanelType.Generic_Ethernet Then
            Return Visibility.Collapsed
        End If

        ' Reached only by panels that are not ICU instances and whose type is none of KONE, TKE,
        ' KC, ARC or Generic_Ethernet.
        Return Visibility.Visible

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
