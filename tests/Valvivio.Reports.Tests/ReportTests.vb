Imports System.Text
Imports Telerik.Reporting
Imports Telerik.Reporting.Processing

Public Class ReportTests

    ''' <summary>
    ''' The AlarmWatch report binds its detail rows to the data table it is given, in the order of
    ''' its person groups, and renders them.
    ''' </summary>
    <Fact>
    Public Sub AlarmWatchReportRendersTheRowsOfItsDataTable()
        Dim table As New DataTable()
        For Each name In {"DoorName", "PersonName", "PersonLetter", "PersonType", "OptionalField1", "OptionalField2", "SiteName"}
            table.Columns.Add(name, GetType(String))
        Next
        table.Columns.Add("LastSeen", GetType(DateTime))
        table.Columns.Add("Direction", GetType(Integer))
        table.Columns.Add("IsActive", GetType(Boolean))
        table.Rows.Add("Front Door", "Baker, Ann", "B", "Staff", "", "", "North", New DateTime(2024, 5, 1, 8, 0, 0), 0, True)
        table.Rows.Add("Back Door", "Carter, Bob", "C", "Visitor", "", "", "North", New DateTime(2024, 5, 1, 9, 30, 0), 1, False)

        Dim report As New AlarmWatchReportGenerator With {.DataSource = table}
        Dim result As RenderingResult = New ReportProcessor().RenderReport("CSV", New InstanceReportSource With {.ReportDocument = report}, Nothing)

        Assert.Empty(result.Errors)
        Dim lines = Encoding.UTF8.GetString(result.DocumentBytes).Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Assert.Equal(3, lines.Length)
        Assert.Contains("Front Door", lines(1))
        Assert.Contains("Baker, Ann", lines(1))
        Assert.Contains("Carter, Bob", lines(2))

        Dim pdf = New ReportProcessor().RenderReport("PDF", New InstanceReportSource With {.ReportDocument = report}, Nothing)
        Assert.Empty(pdf.Errors)
        Assert.Equal("%PDF", Encoding.ASCII.GetString(pdf.DocumentBytes, 0, 4))
    End Sub

End Class
