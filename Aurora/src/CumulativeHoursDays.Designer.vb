Partial Class CumulativeHoursDays
    Inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim instanceReportSource5 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim group4 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter4 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule7 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule8 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.TotalTimeHeader = New Telerik.Reporting.TextBox()
        Me.OutTimeHeader = New Telerik.Reporting.TextBox()
        Me.InTimeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.SubReportDayDetails = New Telerik.Reporting.SubReport()
        Me.DayTotals = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TotalTimeHeader, Me.OutTimeHeader, Me.InTimeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        '
        'TotalTimeHeader
        '
        Me.TotalTimeHeader.CanGrow = True
        Me.TotalTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TotalTimeHeader.Name = "TotalTimeHeader"
        Me.TotalTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TotalTimeHeader.StyleName = "Caption"
        Me.TotalTimeHeader.Value = "= My.Localize(""Timehhmm"")"
        '
        'OutTimeHeader
        '
        Me.OutTimeHeader.CanGrow = True
        Me.OutTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OutTimeHeader.Name = "OutTimeHeader"
        Me.OutTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OutTimeHeader.StyleName = "Caption"
        Me.OutTimeHeader.Value = "= My.Localize(""DirectionOut"")"
        '
        'InTimeHeader
        '
        Me.InTimeHeader.CanGrow = True
        Me.InTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.InTimeHeader.Name = "InTimeHeader"
        Me.InTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.InTimeHeader.StyleName = "Caption"
        Me.InTimeHeader.Value = "= My.Localize(""DirectionIn"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportDayDetails, Me.DayTotals})
        Me.Detail.Name = "Detail"
        '
        'SubReportDayDetails
        '
        Me.SubReportDayDetails.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1R))
        Me.SubReportDayDetails.Name = "SubReportDayDetails"
        instanceReportSource5.ReportDocument = Nothing
        Me.SubReportDayDetails.ReportSource = instanceReportSource5
        Me.SubReportDayDetails.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        '
        'DayTotals
        '
        Me.DayTotals.CanGrow = True
        Me.DayTotals.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.2000000029802322R))
        Me.DayTotals.Name = "DayTotals"
        Me.DayTotals.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DayTotals.Style.Color = System.Drawing.Color.Navy
        Me.DayTotals.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.DayTotals.Style.LineColor = System.Drawing.Color.Black
        Me.DayTotals.StyleName = "Caption"
        Me.DayTotals.Value = "= My.DayTotals(Fields.CurrentDate, Fields.TotalTime)"
        '
        'CumulativeHoursDays
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        group4.GroupFooter = Me.GroupFooter
        group4.GroupHeader = Me.GroupHeader
        group4.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group4})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "CumulativeHoursDays"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter4.Name = "PersonID"
        Me.ReportParameters.Add(reportParameter4)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule7.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule7.Style.Font.Bold = True
        styleRule7.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule8.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule8.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule7, styleRule8})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(17R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents TotalTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents OutTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents InTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportDayDetails As Telerik.Reporting.SubReport
    Friend WithEvents DayTotals As Telerik.Reporting.TextBox
End Class
