Partial Public Class ContactOptionalFields
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Designer setup adds the PersonID filter, so only that person's rows print.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
