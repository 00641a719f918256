Partial Class SitePresent3Schedules
    Inherits Telerik.Reporting.Report

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule
        Dim labelsGroup1 As Telerik.Reporting.Group
        'NOTE: The following procedure is required by the telerik Reporting Designer
        'It can be modified using the telerik Reporting Designer.  
        'Do not modify it using the code editor.
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleNameHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        ReportParameter1 = New Telerik.Reporting.ReportParameter()
        StyleRule1 = New Telerik.Reporting.Drawing.StyleRule()
        StyleRule2 = New Telerik.Reporting.Drawing.StyleRule()
        labelsGroup1 = New Telerik.Reporting.Group()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter1"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleNameHeader})
        Me.GroupHeader.Name = "GroupHeader1"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'ScheduleNameHeader
        '
        Me.ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleNameHeader.Name = "ScheduleNameHeader"
        Me.ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleNameHeader.StyleName = "Caption"
        Me.ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleName})
        Me.Detail.Name = "Detail1"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "=Fields.TimeZoneName"
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.ReaderID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.ReaderID.Value"))
        '
        'labelsGroup1
        '
        labelsGroup1.GroupFooter = Me.GroupFooter
        labelsGroup1.GroupHeader = Me.GroupHeader
        labelsGroup1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labelsGroup1})
        '
        'ReportParameter1
        '
        ReportParameter1.Name = "ReaderID"
        Me.ReportParameters.Add(ReportParameter1)
        '
        'StyleRule1
        '
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.BackgroundColor = System.Drawing.Color.Empty
        StyleRule1.Style.BorderColor.Default = System.Drawing.Color.Black
        StyleRule1.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        StyleRule1.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'StyleRule2
        '
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        '
        'SitePresent3Schedules
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "SitePresent3Schedules"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(8.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox
End Class
