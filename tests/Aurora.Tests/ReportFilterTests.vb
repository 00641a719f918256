Imports System.Text
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing

Public Class ReportFilterTests

    ''' <summary>
    ''' The cumulative hours day-details sub-report keeps only the rows of the person and day named
    ''' by its parameters.
    ''' </summary>
    <Fact>
    Public Sub CumulativeHoursDayDetailsShowsTheRowsOfThePersonAndDay()
        Dim table As New DataTable()
        table.Columns.Add("PersonID", GetType(String))
        table.Columns.Add("CurrentDate", GetType(DateTime))
        table.Columns.Add("InTime", GetType(String))
        table.Columns.Add("OutTime", GetType(String))
        table.Columns.Add("TotalTime", GetType(String))
        table.Rows.Add("1", New DateTime(2024, 5, 1), "08:00", "12:00", "04:00")
        table.Rows.Add("1", New DateTime(2024, 5, 2), "07:15", "11:15", "04:00")
        table.Rows.Add("2", New DateTime(2024, 5, 1), "09:30", "17:30", "08:00")

        Dim report As New Valvivio.CumulativeHoursDayDetails With {.DataSource = table}
        report.ReportParameters("PersonID").Value = "1"
        report.ReportParameters("CurrentDate").Value = New DateTime(2024, 5, 1)
        Dim result As RenderingResult = New ReportProcessor().RenderReport("CSV", New InstanceReportSource With {.ReportDocument = report}, Nothing)

        Assert.Empty(result.Errors)
        Dim text = Encoding.UTF8.GetString(result.DocumentBytes)
        Assert.Contains("08:00", text)
        Assert.DoesNotContain("07:15", text)
        Assert.DoesNotContain("09:30", text)
    End Sub

End Class
