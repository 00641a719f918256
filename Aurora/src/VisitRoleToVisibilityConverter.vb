' Decides whether the current user may work on a bound Visit. Cancelled and completed visits are
' always refused, before any role check. A new visit is judged by Add-Visits, and any other visit
' by the role or roles in the parameter. The answer is shaped as Visibility or Boolean, and
' Nothing when the value is not a Visit or the thread principal is not the application's principal
' type.
Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.Enums


Friend Class VisitRoleToVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (value Is Nothing) Then Return Nothing
        Dim systemprincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim visit As Visit = TryCast(value, Visit)
        If systemprincipal IsNot Nothing AndAlso visit IsNot Nothing Then
            ' Cancelled or completed visits return False, or Collapsed when the target is
            ' Visibility.
            If visit.Status = VisitStatus.Cancelled Or visit.Status = VisitStatus.Completed Then
                ' Each branch is wrapped in CObj so that If has one common type, Object. This lets
                ' it return either a Visibility or a Boolean.
                Return If(targetType Is GetType(Visibility), CObj(Visibility.Collapsed), CObj(False)) 'don't allow edits
            End If

            'new Hard-coded cause im lazy
            If visit.IsNew Then
                ' This replaces the parameter entirely, so an unsaved visit ignores the roles
                ' given in XAML.
                parameter = "Add-Visits"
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
    ''' An array parameter grants truePart when the principal holds any listed role, and an empty
    ''' array gives falsePart. A single parameter is converted to a string and tested as one role.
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
