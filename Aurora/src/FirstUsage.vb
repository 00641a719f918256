' Defines a Telerik report that runs InitializeComponent whenever an instance is constructed.
Partial Public Class FirstUsage
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
