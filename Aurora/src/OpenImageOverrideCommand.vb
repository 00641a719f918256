' Turns the editor's open action into an event, so host code decides how an image gets opened.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Media.Imaging.ImageEditorCommands

Friend Class OpenImageOverrideCommand
Inherits OpenImageCommand

    Public Sub New(ByVal owner As RadImageEditor)
        MyBase.New(owner)
    End Sub

    Protected Overloads Overrides Sub ExecuteOverride(ByVal parameter As Object)
        ' The sender is the owning RadImageEditor, not this command.
        RaiseEvent ImageOpenedEvent(Owner, EventArgs.Empty)
    End Sub

    Public Event ImageOpenedEvent As EventHandler

End Class
