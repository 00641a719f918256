' Numeric masked input for a 0 to 255 colour channel that wraps values out of range.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.MaskedInput
Public Class RGBRadMaskedNumericInput
    Inherits RadMaskedNumericInput

    Public Sub New()
        MyBase.New()
    End Sub

    Private Sub RGBRadMaskedNumericInput_ValueChanging(sender As Object, e As RadMaskedInputValueChangingEventArgs) Handles Me.ValueChanging
        ' Stepping below 0, for example to -1, yields 255, and going past 255 yields 0. Both cases
        ' mark the event handled.
        If e.NewValue < 0 Then
            Me.Text = "255"
            Me.Value = "255"
            e.Handled = True
        ElseIf e.NewValue > 255 Then
            Me.Text = "0"
            Me.Value = "0"
            e.Handled = True
        End If

    End Sub

End Class
