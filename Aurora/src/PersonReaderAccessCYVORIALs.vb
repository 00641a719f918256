' Telerik report class that runs InitializeComponent each time an instance is constructed.
Partial Public Class PersonReaderAccessCYVORIALs
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()

    End Sub
End Class
