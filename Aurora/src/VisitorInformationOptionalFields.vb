' The constructor only calls InitializeComponent, so this partial class's components are set up
' when it is created.
Partial Public Class VisitorInformationOptionalFields
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
