' Refreshes the grid's enabled-state binding once the view has loaded, and filters the auxiliary
' outputs shown by a collection view by their number.
Imports System.Windows
Imports System.Windows.Data

Public Class ACUInformationSetup

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub ACUInformationSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        UpdatePermissionBindings()

    End Sub

    Private Sub UpdatePermissionBindings()

        ACUGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        Dim ao As AuxiliaryOutput = DirectCast(e.Item, AuxiliaryOutput)
        ' Only numbers below 9 pass, so output 8 is shown and 9 or above is hidden.
        If ao.Number < 9 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

End Class
