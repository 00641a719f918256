Imports System.Text.RegularExpressions

''' <summary>
''' Input masks for text boxes: SetMask keeps a text box's text matching a regular expression,
''' refusing typed or pasted text that would break it (ApplicationUtilities' encryption key).
''' </summary>
Public NotInheritable Class Masking

    Private Shared ReadOnly MaskProperty As DependencyProperty = DependencyProperty.RegisterAttached("Mask", GetType(Regex), GetType(Masking))

    Private Sub New()
    End Sub

    Public Shared Sub SetMask(ByVal textBox As TextBox, ByVal pattern As String)
        If textBox.GetValue(MaskProperty) Is Nothing Then
            AddHandler textBox.PreviewTextInput, AddressOf TextBox_PreviewTextInput
            DataObject.AddPastingHandler(textBox, AddressOf TextBox_Pasting)
        End If
        textBox.SetValue(MaskProperty, New Regex(pattern))
    End Sub

    ''' <summary>The text the box would hold with the selection replaced by the given text.</summary>
    Private Shared Function ProposedText(ByVal textBox As TextBox, ByVal input As String) As String
        Return textBox.Text.Remove(textBox.SelectionStart, textBox.SelectionLength).Insert(textBox.SelectionStart, input)
    End Function

    Private Shared Sub TextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs)
        Dim textBox As TextBox = DirectCast(sender, TextBox)
        e.Handled = Not DirectCast(textBox.GetValue(MaskProperty), Regex).IsMatch(ProposedText(textBox, e.Text))
    End Sub

    Private Shared Sub TextBox_Pasting(sender As Object, e As DataObjectPastingEventArgs)
        Dim textBox As TextBox = DirectCast(sender, TextBox)
        Dim pasted As String = TryCast(e.DataObject.GetData(GetType(String)), String)
        If pasted Is Nothing OrElse Not DirectCast(textBox.GetValue(MaskProperty), Regex).IsMatch(ProposedText(textBox, pasted)) Then e.CancelCommand()
    End Sub

End Class
