Imports System.Windows.Input

''' <summary>
''' Usage: 
''' - Create a using statement to create an instance of this class.
''' </summary>
Friend Class WaitCursor
    Implements IDisposable
    Private previousCursor As Cursor

    Public Sub New()
        ' Saving the earlier override lets nested instances restore the right cursor when disposed
        ' in reverse order.
        previousCursor = Mouse.OverrideCursor
        Mouse.OverrideCursor = Cursors.Wait
    End Sub

#Region "IDisposable Support"
    Public Sub Dispose() Implements IDisposable.Dispose
        Mouse.OverrideCursor = previousCursor
    End Sub
#End Region

End Class
