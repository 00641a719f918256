Partial Public Class MainWindow

    ''' <summary>
    ''' Ends the program at once. Its callers go on as if it never returns, so it does not.
    ''' </summary>
    Private Sub EndApp()
        End
    End Sub

End Class
