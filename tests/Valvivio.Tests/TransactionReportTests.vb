Imports System.Security
Imports System.Threading

''' <summary>The transaction report page runs and exports a report only for a user who may run reports.</summary>
Public Class TransactionReportTests

    <Fact>
    Public Sub OnlyAUserWhoMayRunReportsGetsAReportOrAnExport()
        Dim report As New TransactionReport(New DataTable().Rows.Add())
        Dim previous = Thread.CurrentPrincipal
        Thread.CurrentPrincipal = New Principal.GenericPrincipal(New Principal.GenericIdentity("x"), {"Edit-People"})
        Try
            Assert.Throws(Of SecurityException)(Function() report.MakeReport(Date.Today, Date.Today))
            Assert.Throws(Of SecurityException)(Function() report.MakeExport(Date.Today, Date.Today))
        Finally
            Thread.CurrentPrincipal = previous
        End Try
    End Sub

End Class
