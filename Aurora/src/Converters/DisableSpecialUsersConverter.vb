' Decides, for a bound IntrusionUser, whether it is one of the users numbered 35 to 39 on a panel
' other than ZKAXPanel or ZKAXII; any other value gives False.
Imports System.Globalization
Imports System.Windows.Data
Imports Valvivio.Enums

Namespace Converters
Public Class DisableSpecialUsersConverter
    Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim iUser As IntrusionUser
        iUser = TryCast(value, IntrusionUser)
        If iUser IsNot Nothing Then
            ' Parent must be a Panel: DirectCast throws InvalidCastException for any other type.
            If Not (DirectCast(iUser.Parent, Panel).PanelType = PanelType.ZKAXPanel OrElse DirectCast(iUser.Parent, Panel).PanelType = PanelType.ZKAXII) Then
                ' Example: on such a panel Number 35 or 39 gives True, while 34 or 40 gives False.
                If iUser.Number > 34 And iUser.Number < 40 Then Return True
            Else
                Return False
            End If
        End If
        Return False
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
End Namespace
