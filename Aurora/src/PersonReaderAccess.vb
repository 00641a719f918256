' Defines a Telerik report type whose constructor runs InitializeComponent on every new instance.
Partial Public Class PersonReaderAccess
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
