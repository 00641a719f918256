Imports System.Globalization
Imports Valvivio.Enums
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data

Namespace Converters
''' <summary>
''' Visible only when the current user holds a role named in parameter and the bound ICU's panel
''' type is ZKAXII.
''' </summary>
Public Class RoleToVisibilityAndAreasConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Any principal that is not a ValvivioPrincipal, or none at all, leaves the element
        ' collapsed.
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If principal IsNot Nothing AndAlso value IsNot Nothing Then
            Dim icu = TryCast(value, ICU)
            ' A value that is not an ICU collapses before any role check.
            If icu Is Nothing Then Return Visibility.Collapsed

            If TestIsInRole(principal,
                            parameter,
                            Visibility.Visible,
                            Visibility.Collapsed) = Visibility.Visible Then

                If icu.PanelType = PanelType.ZKAXII Then Return Visibility.Visible
            End If
        End If

        Return Visibility.Collapsed
    End Function

    Private Function TestIsInRole(principal As ValvivioPrincipal, parameter As Object, truePart As Object, falsePart As Object) As Object
        ' With an array parameter, matching any one role is enough.
        If TypeOf parameter Is Array Then
            ' When binding to collectionviewsource, the parameter happens to be a special class that derives from CollectionViewGroup
            ' in attempt to bind to CollectionViewGroup.Name so we assume that ALL roles are strings.
            For Each role In DirectCast(parameter, Array)
                ' Stops at the first matching role. An empty array gives falsePart.
                If principal.IsInRole(role) Then
                    Return truePart
                End If
            Next
            Return falsePart
        Else
            Return If(principal.IsInRole(parameter), truePart, falsePart)
        End If
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
End Namespace
