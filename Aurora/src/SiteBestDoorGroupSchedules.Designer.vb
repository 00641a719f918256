Partial Class SiteBestDoorGroupSchedules
    Inherits Telerik.Reporting.Report
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents BestDoorGroupName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents ScheduleOffModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleHeader As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorGroupHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleOnModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleOnMode As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleOffMode As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ScheduleOffModeHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleHeader = New Telerik.Reporting.TextBox()
        Me.BestDoorGroupHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleOnModeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.BestDoorGroupName = New Telerik.Reporting.TextBox()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        Me.ScheduleOnMode = New Telerik.Reporting.TextBox()
        Me.ScheduleOffMode = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ScheduleOffModeHeader, Me.ScheduleHeader, Me.BestDoorGroupHeader, Me.ScheduleOnModeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ScheduleOffModeHeader
        '
        Me.ScheduleOffModeHeader.CanGrow = True
        Me.ScheduleOffModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleOffModeHeader.Name = "ScheduleOffModeHeader"
        Me.ScheduleOffModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleOffModeHeader.StyleName = "Caption"
        Me.ScheduleOffModeHeader.Value = "= My.Localize(""TimeZoneOffMode"")"
        '
        'ScheduleHeader
        '
        Me.ScheduleHeader.CanGrow = True
        Me.ScheduleHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleHeader.Name = "ScheduleHeader"
        Me.ScheduleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleHeader.StyleName = "Caption"
        Me.ScheduleHeader.Value = "= My.Localize(""Schedule"")"
        '
        'BestDoorGroupHeader
        '
        Me.BestDoorGroupHeader.CanGrow = True
        Me.BestDoorGroupHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.BestDoorGroupHeader.Name = "BestDoorGroupHeader"
        Me.BestDoorGroupHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestDoorGroupHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.BestDoorGroupHeader.StyleName = "Caption"
        Me.BestDoorGroupHeader.Value = "= My.Localize(""BestDoorGroup"")"
        '
        'ScheduleOnModeHeader
        '
        Me.ScheduleOnModeHeader.CanGrow = True
        Me.ScheduleOnModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleOnModeHeader.Name = "ScheduleOnModeHeader"
        Me.ScheduleOnModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleOnModeHeader.StyleName = "Caption"
        Me.ScheduleOnModeHeader.Value = "= My.Localize(""TimeZoneOnMode"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BestDoorGroupName, Me.ScheduleName, Me.ScheduleOnMode, Me.ScheduleOffMode})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'BestDoorGroupName
        '
        Me.BestDoorGroupName.CanGrow = True
        Me.BestDoorGroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.BestDoorGroupName.Name = "BestDoorGroupName"
        Me.BestDoorGroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestDoorGroupName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.BestDoorGroupName.StyleName = "Data"
        Me.BestDoorGroupName.Value = "= Fields.Name"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
        FormattingRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        FormattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "=""846e966e-2401-2401-2401-2401846e966e"""))
        FormattingRule3.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
        Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2, FormattingRule3})
        Me.ScheduleName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.999800205230713R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "=My.NotAssigned(Fields.TimeZoneName)"
        '
        'ScheduleOnMode
        '
        Me.ScheduleOnMode.CanGrow = True
        Me.ScheduleOnMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleOnMode.Name = "ScheduleOnMode"
        Me.ScheduleOnMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleOnMode.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ScheduleOnMode.StyleName = "Data"
        Me.ScheduleOnMode.Value = "= My.BestScheduleMode(Fields.TimeZoneOnMode)"
        '
        'ScheduleOffMode
        '
        Me.ScheduleOffMode.CanGrow = True
        Me.ScheduleOffMode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ScheduleOffMode.Name = "ScheduleOffMode"
        Me.ScheduleOffMode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ScheduleOffMode.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ScheduleOffMode.StyleName = "Data"
        Me.ScheduleOffMode.Value = "= My.BestScheduleMode(Fields.TimeZoneOffMode)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""BestDoorGroupSchedules"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'SiteBestDoorGroupSchedules
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "group"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteDoorSchedules"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
