' Numeric masked input that wraps values past its 0 to 1 range: a proposed value below 0 is
' replaced by 1, and one above 1 is replaced by 0.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.MaskedInput

Public Class ARadMaskedNumericInput
    Inherits RadMaskedNumericInput

    Public Sub New()
        MyBase.new()
    End Sub

    Private Sub RGBRadMaskedNumericInput_ValueChanging(sender As Object, e As RadMaskedInputValueChangingEventArgs) Handles Me.ValueChanging
        If e.NewValue < 0 Then
            Me.Text = "1"
            Me.Value = "1"
        ElseIf e.NewValue > 1 Then
            Me.Text = "0"
            Me.Value = "0"
        End If

    End Sub


End Class
