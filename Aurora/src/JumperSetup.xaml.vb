' Handles this control's Loaded event by calling UpdatePermissionBindings, the hook for
' permission-based bindings.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Public Class JumperSetup
#Region " Events "

    Private Sub JumperSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        ' Runs on Loaded, after the XAML elements exist.
        UpdatePermissionBindings()

    End Sub

#End Region


#Region " Methods "
    ' Permission based Bindings.
    Private Sub UpdatePermissionBindings()

    End Sub
#End Region

End Class
