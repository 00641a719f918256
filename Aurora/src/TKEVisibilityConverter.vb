' Converter that gives True or Visible only when the bound value is a Panel of type TKE. Any other
' panel type, Nothing, or a non-Panel value gives False or Collapsed, and targets other than
' Boolean and Visibility get a Boolean.
Imports System.Globalization
Imports System.Windows.Data

Friend Class TKEVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Dim panel As Panel = TryCast(value, Panel)

        If panel IsNot Nothing AndAlso panel.PanelType = Enums.PanelType.TKE Then
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

        Select Case targetType
            Case GetType(Boolean) : Return False
            Case GetType(Visibility) : Return Visibility.Collapsed
            Case Else : Return False
        End Select

    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
