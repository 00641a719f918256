Imports System.Windows
Imports Telerik.Windows.Controls

''' <summary>
''' Attached behaviours of the setup pages. IsDataErrorInfoEnabled makes a grid show the
''' IDataErrorInfo errors of its rows while they are only viewed, not just while edited.
''' </summary>
Public NotInheritable Class SetupPageBehaviors

    Public Shared ReadOnly IsDataErrorInfoEnabledProperty As DependencyProperty =
        DependencyProperty.RegisterAttached("IsDataErrorInfoEnabled", GetType(Boolean), GetType(SetupPageBehaviors), New PropertyMetadata(False, AddressOf IsDataErrorInfoEnabledChanged))

    Private Sub New()
    End Sub

    Public Shared Function GetIsDataErrorInfoEnabled(ByVal element As DependencyObject) As Boolean
        Return CBool(element.GetValue(IsDataErrorInfoEnabledProperty))
    End Function

    Public Shared Sub SetIsDataErrorInfoEnabled(ByVal element As DependencyObject, ByVal value As Boolean)
        element.SetValue(IsDataErrorInfoEnabledProperty, value)
    End Sub

    Private Shared Sub IsDataErrorInfoEnabledChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim grid As RadGridView = TryCast(d, RadGridView)
        If grid Is Nothing Then Return
        grid.ValidatesOnDataErrors = If(CBool(e.NewValue), GridViewValidationMode.InViewMode, GridViewValidationMode.Default)
    End Sub

End Class
