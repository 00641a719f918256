Imports System.Globalization
Imports System.Windows.Data


''' <summary>
''' Visible only for the master role and only when the bound value is true.
''' </summary>
Public Class AddSiteVisibilityConverter
    Implements IValueConverter
    ''' <summary>
    ''' The Master role decides visibility, and the bound value can then only hide the element.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim roleConverter As New RoleToVisibilityConverter
        ' The result goes through CByte into the Visibility enumeration, where Visible is 0,
        ' Hidden 1 and Collapsed 2.
        Dim vis As Visibility = CByte(roleConverter.Convert(Nothing, GetType(System.Windows.Visibility), "Master", Nothing))
        If vis = Visibility.Visible Then
            ' CBool of Nothing is False, so a null value collapses the element.
            If Not CBool(value) Then
                vis = Visibility.Collapsed
            End If
        End If
        Return vis
    End Function


    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Visibility is based on the view-site-features permission and on whether the user is master role.
''' Master can only see in UI if the site being viewed is new. 
''' </summary>
Public Class ViewSiteVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Visible when the user has View-SiteInformation, or is Master and the site is unsaved. A
    ''' principal that is not a ValvivioPrincipal always gets Collapsed or False.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Thread.CurrentPrincipal must be set, since IsInRole is called on it before the type
        ' check.
        Dim master As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("Master")
        Dim Viewable As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("View-SiteInformation")
        Dim newSite As Boolean
        ' A non-Site value counts as not new, so Master alone does not show the element.
        If value IsNot Nothing AndAlso TypeOf value Is Site Then
            newSite = CType(value, Site).IsNew
        End If


        ' return value based on type
        Select Case targetType
            Case GetType(System.Windows.Visibility)
                If principal IsNot Nothing AndAlso (Viewable OrElse (master AndAlso newSite)) Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            ' Every target type other than Visibility gets a Boolean.
            Case Else
                If principal IsNot Nothing AndAlso (Viewable OrElse (master AndAlso newSite)) Then
                    Return True
                Else
                    Return False
                End If
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Inverse of ViewSiteVisibilityConverter: hidden when the user may view site information,
''' or is master role and the site being viewed is new.
''' </summary>
Public Class InvertedViewSiteVisibilityConverter
    Implements IValueConverter

    ''' <summary>
    ''' Mirror of ViewSiteVisibilityConverter; keep both conditions in step. Example: Master
    ''' viewing an unsaved site without the view role gets Collapsed here and Visible there.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim master As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("Master")
        Dim Viewable As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("View-SiteInformation")
        Dim newSite As Boolean
        If value IsNot Nothing AndAlso TypeOf value Is Site Then
            newSite = CType(value, Site).IsNew
        End If

        Select Case targetType
            Case GetType(System.Windows.Visibility)
                If principal IsNot Nothing AndAlso (Viewable OrElse (master AndAlso newSite)) Then
                    Return Visibility.Collapsed
                Else
                    Return Visibility.Visible
                End If
            Case Else
                If principal IsNot Nothing AndAlso (Viewable OrElse (master AndAlso newSite)) Then
                    Return False
                Else
                    Return True
                End If
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Added to give more control on when to show features like buttons and perform actions.
''' </summary>
Public Class EditSitePermissionsConverter
    Implements IValueConverter

    ''' <summary>
    ''' Same rule as ViewSiteVisibilityConverter, with Edit-SiteInformation in place of the view
    ''' role.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim master As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("Master")
        Dim editable As Boolean = Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation")
        Dim newSite As Boolean
        If value IsNot Nothing AndAlso TypeOf value Is Site Then
            newSite = CType(value, Site).IsNew
        End If

        ' return value based on type
        Select Case targetType
            Case GetType(System.Windows.Visibility)
                If principal IsNot Nothing AndAlso (editable OrElse (master AndAlso newSite)) Then
                    Return Visibility.Visible
                Else
                    Return Visibility.Collapsed
                End If
            Case Else
                If principal IsNot Nothing AndAlso (editable OrElse (master AndAlso newSite)) Then
                    Return True
                Else
                    Return False
                End If
        End Select
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
