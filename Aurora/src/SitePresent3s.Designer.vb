Partial Class SitePresent3s
    Inherits Telerik.Reporting.Report
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReaderName As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumber As Telerik.Reporting.TextBox
    Friend WithEvents P3Mode As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents SubReportP3Groups As Telerik.Reporting.SubReport
    Friend WithEvents SubReportP3TimeZones As Telerik.Reporting.SubReport
    Friend WithEvents SubReportP3Partitions As Telerik.Reporting.SubReport
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents P3ModeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumberHeader As Telerik.Reporting.TextBox

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim InstanceReportSource3 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ReaderName = New Telerik.Reporting.TextBox()
        Me.ReaderNumber = New Telerik.Reporting.TextBox()
        Me.P3Mode = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.SubReportP3Groups = New Telerik.Reporting.SubReport()
        Me.SubReportP3TimeZones = New Telerik.Reporting.SubReport()
        Me.SubReportP3Partitions = New Telerik.Reporting.SubReport()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.P3ModeHeader = New Telerik.Reporting.TextBox()
        Me.ReaderNameHeader = New Telerik.Reporting.TextBox()
        Me.ReaderNumberHeader = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.Visible = False
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0999999046325684R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReaderName, Me.ReaderNumber, Me.P3Mode, Me.ACUName, Me.SubReportP3Groups, Me.SubReportP3TimeZones, Me.SubReportP3Partitions, Me.ACUNameHeader, Me.P3ModeHeader, Me.ReaderNameHeader, Me.ReaderNumberHeader})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'ReaderName
        '
        Me.ReaderName.CanGrow = True
        Me.ReaderName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.ReaderName.Name = "ReaderName"
        Me.ReaderName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderName.StyleName = "Data"
        Me.ReaderName.Value = "= My.ReaderName(Fields.DoorName, Fields.Direction)"
        '
        'ReaderNumber
        '
        Me.ReaderNumber.CanGrow = True
        Me.ReaderNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.ReaderNumber.Name = "ReaderNumber"
        Me.ReaderNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReaderNumber.StyleName = "Data"
        Me.ReaderNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'P3Mode
        '
        Me.P3Mode.CanGrow = True
        Me.P3Mode.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.P3Mode.Name = "P3Mode"
        Me.P3Mode.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.P3Mode.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.P3Mode.StyleName = "Data"
        Me.P3Mode.Value = "= My.Present3Mode(Fields.Mode)"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'SubReportP3Groups
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.Mode", Telerik.Reporting.FilterOperator.Equal, "=0"))
        FormattingRule1.Style.Visible = False
        Me.SubReportP3Groups.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.SubReportP3Groups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.SubReportP3Groups.Name = "SubReportP3Groups"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportP3Groups.ReportSource = InstanceReportSource1
        Me.SubReportP3Groups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.5R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportP3Groups.Style.Visible = True
        '
        'SubReportP3TimeZones
        '
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=FIelds.Mode", Telerik.Reporting.FilterOperator.GreaterThan, "=2"))
        FormattingRule2.Style.Visible = False
        Me.SubReportP3TimeZones.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.SubReportP3TimeZones.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.899999976158142R))
        Me.SubReportP3TimeZones.Name = "SubReportP3TimeZones"
        InstanceReportSource2.ReportDocument = Nothing
        Me.SubReportP3TimeZones.ReportSource = InstanceReportSource2
        Me.SubReportP3TimeZones.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.5R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportP3TimeZones.Style.Visible = True
        '
        'SubReportP3Partitions
        '
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.Mode", Telerik.Reporting.FilterOperator.GreaterThan, "=4"))
        FormattingRule3.Style.Visible = False
        Me.SubReportP3Partitions.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.SubReportP3Partitions.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.SubReportP3Partitions.Name = "SubReportP3Partitions"
        InstanceReportSource3.ReportDocument = Nothing
        Me.SubReportP3Partitions.ReportSource = InstanceReportSource3
        Me.SubReportP3Partitions.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.5R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.SubReportP3Partitions.Style.Visible = True
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ACUNameHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ACUNameHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'P3ModeHeader
        '
        Me.P3ModeHeader.CanGrow = True
        Me.P3ModeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.P3ModeHeader.Name = "P3ModeHeader"
        Me.P3ModeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.P3ModeHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.P3ModeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.P3ModeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.P3ModeHeader.StyleName = "Caption"
        Me.P3ModeHeader.Value = "= My.Localize(""Mode"")"
        '
        'ReaderNameHeader
        '
        Me.ReaderNameHeader.CanGrow = True
        Me.ReaderNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNameHeader.Name = "ReaderNameHeader"
        Me.ReaderNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNameHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReaderNameHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.ReaderNameHeader.StyleName = "Caption"
        Me.ReaderNameHeader.Value = "= My.Localize(""Reader"")"
        '
        'ReaderNumberHeader
        '
        Me.ReaderNumberHeader.CanGrow = True
        Me.ReaderNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumberHeader.Name = "ReaderNumberHeader"
        Me.ReaderNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumberHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReaderNumberHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.ReaderNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReaderNumberHeader.StyleName = "Caption"
        Me.ReaderNumberHeader.Value = "#"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine2, Me.TitleLine1, Me.ReportTitle})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""Present3"")"
        '
        'SitePresent3s
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail, Me.ReportHeader})
        Me.Name = "SitePresent3s"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
