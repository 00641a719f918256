' Telerik report type that sets up its components when constructed.
Partial Public Class SiteInputs
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
