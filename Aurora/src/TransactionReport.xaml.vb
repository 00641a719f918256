#Region " Imports "


Imports System.ComponentModel
Imports Telerik.Windows.Controls
Imports System.Data.SqlClient
Imports System.Windows.Threading
Imports Telerik.Reporting
Imports Telerik.ReportViewer.Wpf
Imports Telerik.Reporting.Cloud
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.GridView
Imports ValvivioClient.DAL
Imports Valvivio.Globals
Imports Telerik.Windows.Drag
Imports ValvivioClient.BLL
Imports Valvivio.ResourceTools

#End Region


Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Inside this class, the unqualified name PropertyChangedEventHandler means this nested
    ''' delegate rather than the imported System.ComponentModel one, even though both take the same
    ''' sender and PropertyChangedEventArgs parameters.
    ''' </summary>
    Public Delegate Sub PropertyChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)

End Class

