' Converters that decide from panel types whether elevator-related UI is shown. Two test a single
' Panel for KONE or TKE, one of them the inverse of the other except for eWeb panels. One tests
' whether any ECU in a Bank is KONE, and one whether any panel in a Site is KONE or TKE. Each
' returns a Boolean for Boolean and other targets and a Visibility for Visibility targets, reads
' its input afresh on each evaluation and keeps no state.
Imports System.Globalization
Imports System.Windows.Data

Friend Class VirtualElevatorVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        Dim panel As Panel = TryCast(value, Panel)

        ' Nothing or a non-Panel value is treated as having no virtual elevator, giving False or
        ' Collapsed.
        If panel IsNot Nothing AndAlso (panel.PanelType = Enums.PanelType.KONE OrElse panel.PanelType = Enums.PanelType.TKE) Then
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

Friend Class InvertedVirtualElevatorVisibilityConverter : Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' The condition below reads: the panel is KONE or TKE, or the panel is eWeb; such panels
        ' hide the element. An eWeb panel is Collapsed here and also Collapsed in
        ' VirtualElevatorVisibilityConverter, so the two are not opposites for eWeb.
        Dim panel As Panel = TryCast(value, Panel)

        'Added eWeb Panel to skip this converter
        If panel IsNot Nothing AndAlso (Not (panel.PanelType <> Enums.PanelType.KONE AndAlso panel.PanelType <> Enums.PanelType.TKE) OrElse panel.PanelType = Enums.PanelType.eWeb) Then
            Select Case targetType
                Case GetType(Boolean) : Return False
                Case GetType(Visibility) : Return Visibility.Collapsed
                Case Else : Return False
            End Select
        End If

        ' Reached for Nothing and non-Panel values as well, so an unbound value shows the element.
        Select Case targetType
            Case GetType(Boolean) : Return True
            Case GetType(Visibility) : Return Visibility.Visible
            Case Else : Return True
        End Select


    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class

Friend Class BankContainsKONEVisibilityConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Anything that is not a Bank, Nothing included, counts as having no KONE ECU.
        Dim bank As Valvivio.Bank = TryCast(value, Bank)
        Dim containsKone As Boolean

        If bank IsNot Nothing Then
            ' FirstOrDefault compared with Nothing works as an existence test and stops at the
            ' first match. For example, ECUs of types TKE and KONE give True, and an empty ECU
            ' list gives False.
            containsKone = (bank.ECUs.FirstOrDefault(Function(x) x.PanelType = Enums.PanelType.KONE) IsNot Nothing)
        Else
            containsKone = False
        End If

        If containsKone Then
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

Friend Class SiteContainsVirtualElevatorVisibilityConverter : Implements IValueConverter

    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

        ' Anything that is not a Site, Nothing included, counts as having no virtual elevator.
        Dim site As Valvivio.Site = TryCast(value, Site)
        Dim containsVirtualElevator As Boolean

        If site IsNot Nothing Then
            ' Only the site's Panels list is searched, and either KONE or TKE counts. For example,
            ' panels of types KC and TKE give True or Visible.
            containsVirtualElevator = (site.Panels.FirstOrDefault(Function(x) x.PanelType = Enums.PanelType.KONE OrElse x.PanelType = Enums.PanelType.TKE) IsNot Nothing)
        Else
            containsVirtualElevator = False
        End If

        If containsVirtualElevator Then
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
