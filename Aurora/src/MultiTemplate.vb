Imports System.Windows.Controls
Imports System.Windows
Imports Telerik.Windows.Controls


''' <summary>
''' A DataTemplateSelector to display correct template for search result
''' </summary>
Public Class SiteSearchDataTemplateSelector
    Inherits DataTemplateSelector
    ''' <summary>
    ''' The hardware layout is used only when the parent page's setup control is a
    ''' HardwareSetup; any other setup control gets the basic layout.
    ''' </summary>
    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Dim FrameworkElement = TryCast(container, FrameworkElement)
        If FrameworkElement IsNot Nothing Then
            Dim SiteSearch As SiteSearchPage = FrameworkElement.ParentOfType(Of SiteSearchPage)
            Dim SetupControl As IAuroraSetupControl = SiteSearch.SetupControl
            Dim SetupControlType As Type = SetupControl.GetType
            ' This is an exact type match, so a subclass of HardwareSetup gets the basic
            ' template.
            If SetupControlType Is GetType(HardwareSetup) Then
                Return FrameworkElement.FindResource("HardwareSiteSearchTemplate")
            End If
            Return FrameworkElement.FindResource("BasicSiteSearchTemplate")
        End If
        Return MyBase.SelectTemplate(item, container)
    End Function

End Class


Public Class SiteDeviceDataTemplateSelector
    Inherits DataTemplateSelector
    Public Overrides Function SelectTemplate(ByVal item As Object, ByVal container As DependencyObject) As DataTemplate
        Dim FrameworkElement = TryCast(container, FrameworkElement)
        If FrameworkElement IsNot Nothing Then
            If item IsNot Nothing Then
                Dim DeviceType As Type = item.GetType
                ' These are exact type checks, so subclasses of these panel types fall through to
                ' the base selector.
                If DeviceType Is GetType(ACU) Or DeviceType Is GetType(ECU) Or DeviceType Is GetType(ICU) Then
                    Return FrameworkElement.FindResource("PanelTemplate")
                End If
                If DeviceType Is GetType(VideoDevice) Then
                    Return FrameworkElement.FindResource("VideoDeviceTemplate")
                End If
            End If
        End If
        ' Reached for a null item, a non-element container, or any other device type.
        Return MyBase.SelectTemplate(item, container)
    End Function

End Class
