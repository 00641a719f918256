' Decides whether the current user may edit a bound user account. The role is Edit-Users, or
' Add-Users for an unsaved account. An Administrator is refused for accounts that hold the Master
' role. A Boolean is returned whatever the target type, and Nothing when either principal is
' missing.
Imports System.Globalization
Imports System.Windows.Data


Friend Class UserRoleToEnabledConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        If (value Is Nothing) Then Return Nothing
        Dim systemprincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' The bound value is itself a principal, the account being edited, not the signed-in user.
        Dim User As ValvivioPrincipal = TryCast(value, ValvivioPrincipal)
        If systemprincipal IsNot Nothing AndAlso User IsNot Nothing Then
            'new Hard-coded cause im lazy
            Dim TestString As String = "Edit-Users"
            If User.IsNew Then
                TestString = "Add-Users"
            End If
            If systemprincipal.IsInRole(TestString) Then
                ' Even with the needed role, an Administrator is refused for Master accounts, so
                ' only users outside the Administrator role can change those.
                If User.IsInRole("Master") AndAlso systemprincipal.IsInRole("Administrator") Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False
            End If

        Else
            Return Nothing
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException()

    End Function
End Class
