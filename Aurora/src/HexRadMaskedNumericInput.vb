' Telerik masked text input subclass that adds nothing beyond the base constructor.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.MaskedInput

Public Class HexRadMaskedNumericInput
    Inherits RadMaskedTextInput

    Public Sub New()
        MyBase.new()
    End Sub

End Class
