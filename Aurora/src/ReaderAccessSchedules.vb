' Defines a Telerik report whose constructor initializes its designed components.
Partial Public Class ReaderAccessSchedules
    Inherits Telerik.Reporting.Report

    Sub New()
        InitializeComponent()
    End Sub
End Class
