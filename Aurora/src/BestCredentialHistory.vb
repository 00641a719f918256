' Constructs a Telerik report, running InitializeComponent when each instance is created.
Public Partial Class BestCredentialHistory
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
