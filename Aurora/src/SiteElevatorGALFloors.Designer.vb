Partial Class SiteElevatorGALFloors
    Inherits Telerik.Reporting.Report
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents FloorName As Telerik.Reporting.TextBox
    Friend WithEvents BankName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents BankNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumber As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim formattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim formattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim reportGroup1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        GroupFooter = New Telerik.Reporting.GroupFooterSection()
        GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Detail = New Telerik.Reporting.DetailSection()
        FloorName = New Telerik.Reporting.TextBox()
        BankName = New Telerik.Reporting.TextBox()
        FloorNumber = New Telerik.Reporting.TextBox()
        ScheduleName = New Telerik.Reporting.TextBox()
        ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        BankNameHeader = New Telerik.Reporting.TextBox()
        ScheduleNameHeader = New Telerik.Reporting.TextBox()
        FloorNameHeader = New Telerik.Reporting.TextBox()
        FloorNumberHeader = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        GroupFooter.Name = "GroupFooter"
        GroupFooter.Style.Visible = False
        GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        GroupHeader.Name = "GroupHeader"
        GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        GroupHeader.Style.Visible = False
        Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {FloorName, BankName, FloorNumber, ScheduleName})
        Detail.KeepTogether = False
        Detail.Name = "Detail"
        Detail.Style.Visible = True
        FloorName.CanGrow = True
        FloorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        FloorName.Name = "FloorName"
        FloorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        FloorName.StyleName = "Data"
        FloorName.Value = "= Fields.Name"
        BankName.CanGrow = True
        BankName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        BankName.Name = "BankName"
        BankName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        BankName.StyleName = "Data"
        BankName.Value = "= Fields.BankName"
        FloorNumber.CanGrow = True
        FloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        FloorNumber.Name = "FloorNumber"
        FloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        FloorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        FloorNumber.StyleName = "Data"
        FloorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        ScheduleName.CanGrow = True
        formattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        formattingRule1.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        formattingRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        formattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        formattingRule2.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        formattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        formattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {formattingRule1, formattingRule2})
        ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        ScheduleName.Name = "ScheduleName"
        ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        ScheduleName.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
        ScheduleName.Style.Font.Name = "Arial"
        ScheduleName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        ScheduleName.StyleName = "Data"
        ScheduleName.Value = "= My.NoAccessTimeZone(Fields.TimeZoneName)"
        ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {BankNameHeader, ScheduleNameHeader, FloorNameHeader, FloorNumberHeader})
        ReportHeader.Name = "ReportHeader"
        ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        BankNameHeader.CanGrow = True
        BankNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        BankNameHeader.Name = "BankNameHeader"
        BankNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        BankNameHeader.StyleName = "Caption"
        BankNameHeader.Value = "= My.Localize(""Bank"")"
        ScheduleNameHeader.CanGrow = True
        ScheduleNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        ScheduleNameHeader.Name = "ScheduleNameHeader"
        ScheduleNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        ScheduleNameHeader.StyleName = "Caption"
        ScheduleNameHeader.Value = "= My.Localize(""Schedule"")"
        FloorNameHeader.CanGrow = True
        FloorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        FloorNameHeader.Name = "FloorNameHeader"
        FloorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        FloorNameHeader.StyleName = "Caption"
        FloorNameHeader.Value = "= My.Localize(""Floor"")"
        FloorNumberHeader.CanGrow = True
        FloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        FloorNumberHeader.Name = "FloorNumberHeader"
        FloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        FloorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        FloorNumberHeader.StyleName = "Caption"
        FloorNumberHeader.Value = "#"
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.GroupID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.GroupID.Value"))
        reportGroup1.GroupFooter = GroupFooter
        reportGroup1.GroupHeader = GroupHeader
        reportGroup1.Name = "Group1"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {GroupHeader, GroupFooter, Detail, ReportHeader})
        Me.Name = "SiteElevatorGALFloors"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "GroupID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.Style.Visible = True
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
