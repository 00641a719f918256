' Two converters that show or hide an element by a panel's type. The first is on for KC, ARC and
' Generic_Ethernet panels, and the second is its exact inverse for every input. Both return a
' Boolean for Boolean targets, a Visibility for Visibility targets and a Boolean for any other
' target.
Imports System.Globalization
Imports System.Windows.Data

Friend Class KCVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        ' Nothing or a value that is not a Panel counts as a non-matching panel, giving False or
        ' Collapsed.
        Dim panel As Panel = TryCast(value, Panel)

        If panel IsNot Nothing AndAlso (panel.PanelType = Enums.PanelType.KC OrElse panel.PanelType = Enums.PanelType.ARC OrElse panel.PanelType = Enums.PanelType.Generic_Ethernet) Then
            Select Case targetType
                Case GetType(Boolean) : Return True
                Case GetType(Visibility) : Return Visibility.Visible
                Case Else : Return True
            End Select
        End If

        ' Collapsed rather than Hidden, so the element gives up its layout space.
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

Friend Class InvertedKCVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Nothing or a non-Panel value counts as non-matching here too, so the inverse shows the
        ' element when no panel is bound.
        Dim panel As Panel = TryCast(value, Panel)

        If panel IsNot Nothing AndAlso (panel.PanelType = Enums.PanelType.KC OrElse panel.PanelType = Enums.PanelType.ARC OrElse panel.PanelType = Enums.PanelType.Generic_Ethernet) Then
            Select Case targetType
                Case GetType(Boolean) : Return False
                Case GetType(Visibility) : Return Visibility.Collapsed
                Case Else : Return False
            End Select
        End If

        Select Case targetType
            Case GetType(Boolean) : Return True
            Case GetType(Visibility) : Return Visibility.Visible
            Case Else : Return True
        End Select


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        ' ConvertBack returns False whatever the value, whereas KCVisibilityConverter returns
        ' True.
        Return False
    End Function
End Class
