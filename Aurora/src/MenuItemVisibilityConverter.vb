Imports System.Globalization
Imports System.Windows.Data

Public Class MenuItemVisibilityConverter : Implements IValueConverter
    ''' <summary>
    ''' Returns True when the bound BubbleBarMenuItem's DetailsKey equals the converter parameter,
    ''' and False for any other value.
    ''' </summary>
    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' The parameter is required: Nothing or whitespace throws ArgumentException on every
        ' evaluation instead of returning False.
        If parameter Is Nothing OrElse String.IsNullOrWhiteSpace(parameter) Then
            Throw New ArgumentException("Please provided the name of the type to compare against", "parameter")
        End If

        If TypeOf (value) Is BubbleBarMenuItem Then
            Dim menuitem As BubbleBarMenuItem = CType(value, BubbleBarMenuItem)
            ' String.Compare without options is case-sensitive, so "Doors" does not match "doors".
            Return String.Compare(menuitem.DetailsKey, TryCast(parameter, String)) = 0
        End If

        Return False
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
