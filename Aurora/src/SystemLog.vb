Imports System.ComponentModel
Imports System.Windows.Forms
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Partial Public Class SystemLog
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Layout, data bindings and styles are all set by InitializeComponent.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        'This call is required by the Telerik Report Designer.
        InitializeComponent()

    End Sub
End Class
