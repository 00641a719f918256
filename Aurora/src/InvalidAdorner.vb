Imports System.Windows.Documents

''' <summary>
''' Marks an input as invalid with a red frame in its adorner layer (UserPage's password boxes
''' while the two entries differ or the password fails validation).
''' </summary>
Public Class InvalidAdorner
    Inherits Adorner

    Public Sub New(ByVal adornedElement As UIElement)
        MyBase.New(adornedElement)
        IsHitTestVisible = False
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As DrawingContext)
        Dim bounds As New Rect(AdornedElement.RenderSize)
        drawingContext.DrawRectangle(Nothing, New Pen(Brushes.Red, 1.5), bounds)
    End Sub

End Class
