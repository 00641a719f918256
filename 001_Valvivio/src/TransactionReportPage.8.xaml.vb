Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Partial Public Class TransactionReportPage
    Inherits Page

End Class
