''' <summary>
''' Attached property IsItemsEnabled, default True, set and read on any Control through the shared
''' accessors; it is registered as Object while the accessors use Boolean.
''' </summary>
Public Class ItemsControlExtensions
    Public Shared ReadOnly IsItemsEnabledProperty As DependencyProperty =
                                                     DependencyProperty.RegisterAttached("IsItemsEnabled",
                                                     GetType(Object),
                                                     GetType(ItemsControlExtensions),
                                                     New FrameworkPropertyMetadata(True))

    Public Shared Sub SetIsItemsEnabled(control As Control, value As Boolean)
        control.SetValue(IsItemsEnabledProperty, value)
    End Sub

    Public Shared Function GetIsItemsEnabled(control As Control) As Boolean
        ' A control that never had the value set returns the metadata default, True.
        Return CBool(control.GetValue(IsItemsEnabledProperty))
    End Function
End Class
