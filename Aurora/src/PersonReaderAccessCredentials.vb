' Each new instance calls InitializeComponent in its constructor before being returned to the
' caller.
Partial Public Class PersonReaderAccessCredentials

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
