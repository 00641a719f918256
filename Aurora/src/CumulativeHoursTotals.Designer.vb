Partial Class CumulativeHoursTotals
    Inherits Telerik.Reporting.Report

    'Required by the Telerik Reporting Designer
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.MSInternal", "CA903:InternalNamespaceShouldNotContainPublicTypes")> _
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PersonTotal As Telerik.Reporting.TextBox

    'NOTE: The following procedure is required by the Telerik Reporting Designer
    'It can be modified using the Telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim ReportParameter2 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PersonTotal = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000008344650269R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonTotal})
        Me.Detail.Name = "Detail"
        '
        'PersonTotal
        '
        Me.PersonTotal.CanGrow = True
        Me.PersonTotal.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PersonTotal.Name = "PersonTotal"
        Me.PersonTotal.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PersonTotal.Style.Color = System.Drawing.Color.Navy
        Me.PersonTotal.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.PersonTotal.StyleName = "Caption"
        Me.PersonTotal.Value = "= My.PersonTotalTime(Parameters.PersonName.Value, Fields.TotalTime)"
        '
        'CumulativeHoursTotals
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail})
        Me.Name = "CumulativeHoursTotals"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "PersonID"
        ReportParameter2.Name = "PersonName"
        Me.ReportParameters.Add(ReportParameter1)
        Me.ReportParameters.Add(ReportParameter2)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Bottom
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
End Class
