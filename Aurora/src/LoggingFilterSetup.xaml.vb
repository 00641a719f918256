' The view's code-behind refreshes the IsEnabled binding of LoggingFilterDetails when the view
' loads. A converter shows an element only when the bound LoggingFilterType value's name matches
' the converter parameter.
Imports System.ComponentModel
Imports Valvivio.ResourceTools.LocalizationExtension
Imports System.Windows
Imports System.Windows.Data
Imports System.Globalization

Partial Public Class LoggingFilterSetup

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub LoggingFilterSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()

    End Sub

    Private Sub UpdatePermissionBindings()
        ' Re-reads the binding source, so IsEnabled reflects values as they stand at load time and
        ' not as they stood when the binding was first evaluated.
        LoggingFilterDetails.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

End Class

Friend Class LoggingFilterTypeVisibilityConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.Convert
        Dim d As Enums.LoggingFilterType = CType(value, Enums.LoggingFilterType)
        Dim s As String = System.Enum.GetName(GetType(Enums.LoggingFilterType), d)
        ' The comparison ignores case: if the enum name is Daily, a parameter of "daily" gives
        ' Visible, and any other name gives Collapsed.
        If String.Compare(s, parameter, True) = 0 Then
            Return Visibility.Visible
        Else
            Return Visibility.Collapsed
        End If
    End Function

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
