' Telerik report whose layout is built when the constructor calls InitializeComponent.
Partial Public Class SitePresent3s
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
