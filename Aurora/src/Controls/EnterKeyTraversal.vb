Imports System.Windows.Input

Namespace Controls.HelperClasses

    ''' <summary>
    ''' Attached property EnterKeyTraversal.IsEnabled: when True, the Enter key moves the keyboard
    ''' focus to the next control, as Tab does.
    ''' </summary>
    Public NotInheritable Class EnterKeyTraversal

        Public Shared ReadOnly IsEnabledProperty As DependencyProperty =
            DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(EnterKeyTraversal),
                                                New UIPropertyMetadata(False, AddressOf IsEnabledChanged))

        Public Shared Function GetIsEnabled(ByVal element As DependencyObject) As Boolean
            Return CBool(element.GetValue(IsEnabledProperty))
        End Function

        Public Shared Sub SetIsEnabled(ByVal element As DependencyObject, ByVal value As Boolean)
            element.SetValue(IsEnabledProperty, value)
        End Sub

        Private Shared Sub IsEnabledChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim element As UIElement = TryCast(d, UIElement)
            If element Is Nothing Then Return
            If CBool(e.NewValue) Then
                AddHandler element.PreviewKeyDown, AddressOf ElementPreviewKeyDown
            Else
                RemoveHandler element.PreviewKeyDown, AddressOf ElementPreviewKeyDown
            End If
        End Sub

        Private Shared Sub ElementPreviewKeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
            If e.Key <> Key.Enter Then Return
            Dim focused As UIElement = TryCast(e.OriginalSource, UIElement)
            If focused IsNot Nothing AndAlso focused.MoveFocus(New TraversalRequest(FocusNavigationDirection.Next)) Then
                e.Handled = True
            End If
        End Sub

    End Class

End Namespace
