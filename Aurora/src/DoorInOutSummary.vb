' Defines a Telerik report that sets up its components when constructed.
Partial Public Class DoorInOutSummary
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
