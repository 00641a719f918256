' Decides whether the current user may act on a bound Device. The converter picks a role, tests
' the thread principal against it, and shapes the answer for the binding's target type. The role
' normally comes from the converter parameter, but a new device always uses the add-hardware role.
' Any other value, or a principal of another type, yields Nothing.
Imports System.Globalization
Imports System.Windows.Data


Friend Class DeviceRoleToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (value Is Nothing) Then Return Nothing
        Dim systemprincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim device As Device = TryCast(value, Device)
        If systemprincipal IsNot Nothing AndAlso device IsNot Nothing Then
            'new Hard-coded cause im lazy
            If device.IsNew Then
                ' This overwrites whatever role or roles the binding supplied, so an unsaved
                ' device is judged only by Add-Hardware.
                parameter = "Add-Hardware"
            End If

            'Convert as appropriate
            Select Case targetType
                Case GetType(Boolean)
                    Return TestIsInRole(systemprincipal, parameter, True, False)
                Case GetType(Visibility)
                    Return TestIsInRole(systemprincipal, parameter, Visibility.Visible, Visibility.Collapsed)
                Case Else
                    Return TestIsInRole(systemprincipal, parameter, True, False)
            End Select
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' An array parameter grants truePart when the principal holds any one of the listed roles; an
    ''' empty array gives falsePart. A single parameter is converted to a string and tested as one
    ''' role name.
    ''' </summary>
    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        If TypeOf parameter Is Array Then 'allow for multiple parameters in xaml
            For Each role As Object In CType(parameter, Array)
                If principal.IsInRole(CStr(role)) Then Return truePart
            Next
            Return falsePart
        Else 'assume single parameter
            Return If(principal.IsInRole(CStr(parameter)), truePart, falsePart)
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
