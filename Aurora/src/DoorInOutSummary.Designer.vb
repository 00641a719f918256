Partial Class DoorInOutSummary
    inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(DoorInOutSummary))
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.ACUHeader = New Telerik.Reporting.TextBox()
        Me.DoorHeader = New Telerik.Reporting.TextBox()
        Me.TotalsHeader = New Telerik.Reporting.TextBox()
        Me.ReportPeriod = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.CurrentCount = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Out = New Telerik.Reporting.TextBox()
        Me.Door = New Telerik.Reporting.TextBox()
        Me.ACU = New Telerik.Reporting.TextBox()
        Me.Ins = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.9000000953674316R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ACUHeader, Me.DoorHeader, Me.TotalsHeader, Me.ReportPeriod, Me.SiteName, Me.TextBox1, Me.CurrentCount})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = true
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'ACUHeader
        '
        Me.ACUHeader.CanGrow = true
        Me.ACUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.ACUHeader.Name = "ACUHeader"
        Me.ACUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACUHeader.StyleName = "Caption"
        Me.ACUHeader.Value = "= My.Localize(""AccessControlUnit"")"
        '
        'DoorHeader
        '
        Me.DoorHeader.CanGrow = true
        Me.DoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.DoorHeader.Name = "DoorHeader"
        Me.DoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DoorHeader.StyleName = "Caption"
        Me.DoorHeader.Value = "= My.Localize(""Door"")"
        '
        'TotalsHeader
        '
        Me.TotalsHeader.CanGrow = true
        Me.TotalsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.5R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.TotalsHeader.Name = "TotalsHeader"
        Me.TotalsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TotalsHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TotalsHeader.StyleName = "Caption"
        Me.TotalsHeader.Value = "= My.Localize(""Out"")"
        '
        'ReportPeriod
        '
        Me.ReportPeriod.Action = Nothing
        Me.ReportPeriod.CanGrow = true
        Me.ReportPeriod.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportPeriod.Name = "ReportPeriod"
        Me.ReportPeriod.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportPeriod.Style.Color = System.Drawing.Color.Navy
        Me.ReportPeriod.Style.Font.Bold = true
        Me.ReportPeriod.Style.Font.Name = "Arial"
        Me.ReportPeriod.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16R)
        Me.ReportPeriod.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportPeriod.StyleName = ""
        Me.ReportPeriod.Value = ""
        '
        'SiteName
        '
        Me.SiteName.CanGrow = true
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SiteName.StyleName = "Caption"
        Me.SiteName.Value = "=Fields.SiteName"
        '
        'TextBox1
        '
        Me.TextBox1.CanGrow = true
        Me.TextBox1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TextBox1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TextBox1.StyleName = "Caption"
        Me.TextBox1.Value = "= My.Localize(""In1"")"
        '
        'CurrentCount
        '
        Me.CurrentCount.CanGrow = true
        Me.CurrentCount.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.CurrentCount.Name = "CurrentCount"
        Me.CurrentCount.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CurrentCount.Style.Color = System.Drawing.Color.Navy
        Me.CurrentCount.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.CurrentCount.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CurrentCount.StyleName = "Caption"
        Me.CurrentCount.Value = "= My.Localize(""Total"") + "": "" + Sum(Fields.InCount-Fields.OutCount) + "" ("" + Sum(Fie"& _ 
    "lds.InCount) + "" "" + My.Localize(""In1"")  + "", "" + Sum(Fields.OutCount) + "" "" + M"& _ 
    "y.Localize(""Out"") + "")"""
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Out, Me.Door, Me.ACU, Me.Ins})
        Me.Detail.Name = "Detail"
        Me.Detail.Style.LineColor = System.Drawing.Color.Black
        '
        'Out
        '
        Me.Out.CanGrow = true
        Me.Out.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Out.Name = "Out"
        Me.Out.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Out.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Out.StyleName = "Data"
        Me.Out.Value = "= IIf(Fields.OutCount=0,""-"",Fields.OutCount)"
        '
        'Door
        '
        Me.Door.CanGrow = true
        Me.Door.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Door.Name = "Door"
        Me.Door.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Door.StyleName = "Data"
        Me.Door.Value = "= Fields.Name"
        '
        'ACU
        '
        Me.ACU.CanGrow = true
        Me.ACU.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACU.Name = "ACU"
        Me.ACU.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACU.StyleName = "Data"
        Me.ACU.Value = "=Fields.PanelName"
        '
        'Ins
        '
        Me.Ins.CanGrow = true
        Me.Ins.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Ins.Name = "Ins"
        Me.Ins.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Ins.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Ins.StyleName = "Data"
        Me.Ins.Value = "= IIf(Fields.InCount=0,""-"",Fields.InCount)"
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderColor.Default = System.Drawing.Color.Black
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PageFooter.Style.LineColor = System.Drawing.Color.Black
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PageNumber.StyleName = ""
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.ReportTime.StyleName = ""
        Me.ReportTime.Value = "=NOW()"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.999897956848145R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = true
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(18R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""DoorInOutSummaryReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'Group1
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.SiteName"))
        Group1.Name = "Group1"
        '
        'Door_x0020_In_x002D_Out_x0020_Summary_x0020_Report
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "Door In-Out Summary Report"
        Me.PageSettings.ColumnSpacing = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PageSettings.Landscape = false
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = true
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(9R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit
    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents ACUHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents TotalsHeader As Telerik.Reporting.TextBox
    Friend WithEvents Out As Telerik.Reporting.TextBox
    Friend WithEvents Door As Telerik.Reporting.TextBox
    Friend WithEvents ACU As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportPeriod As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents Ins As Telerik.Reporting.TextBox
    Friend WithEvents CurrentCount As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
