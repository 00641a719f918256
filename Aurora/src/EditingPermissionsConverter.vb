' Grants or denies editing based on roles the converter derives from the parameter. Holding the
' edit role always succeeds. The add role counts only when the bound object is a new data object.
' A TimeZoneViewModel is unwrapped to its TimeZone first. The answer is shaped as Visibility or
' Boolean, and Nothing when the thread principal is not the application's principal type.
Imports System.Globalization
Imports System.Windows.Data


Friend Class EditingPermissionsConverter
    Implements System.Windows.Data.IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim systemprincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If systemprincipal IsNot Nothing Then
            Select Case targetType
                Case GetType(Boolean)
                    Return TestIsInRole(systemprincipal, value, parameter, True, False)
                Case GetType(Visibility)
                    Return TestIsInRole(systemprincipal, value, parameter, Visibility.Visible, Visibility.Collapsed)
                Case Else
                    Return TestIsInRole(systemprincipal, value, parameter, True, False)
            End Select
        Else
            Return Nothing
        End If
    End Function

    Private Function TestIsInRole(principal As ValvivioPrincipal, value As Object, parameter As Object, truePart As Object, falsePart As Object) As Object
        ' The parameter names the feature, so "Doors" yields "Edit-Doors" and "Add-Doors".
        Dim editRole = String.Format("Edit-{0}", parameter)
        Dim addRole = String.Format("Add-{0}", parameter)
        ' The edit role is checked first and does not depend on the bound object.
        If principal.IsInRole(editRole) Then Return truePart
        Dim data = TryCast(value, Base)
        ' A view model is not a Base, so its wrapped TimeZone is the object whose IsNew is
        ' checked.
        If data Is Nothing AndAlso TypeOf value Is TimeZoneViewModel Then
            data = CType(value, TimeZoneViewModel).TimeZone
        End If
        If data IsNot Nothing Then
            ' The add role only lets a user act on records that are not saved yet.
            If principal.IsInRole(addRole) AndAlso data.IsNew Then Return truePart
        End If
        Return falsePart
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As System.Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
