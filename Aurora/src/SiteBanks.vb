''' <summary>
''' One detail row per bank, bound to Fields.Name. Both sub-report sources start with no document,
''' so they print nothing until one is assigned.
''' </summary>
Public Class SiteBanks
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Builds the whole layout through InitializeComponent, so every item below exists only after
    ''' this call. The detail band stacks the bank name, the floors caption and sub-report, then the
    ''' access-control caption and sub-report.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim InstanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim InstanceReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule4 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.FloorsHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.BankName = New Telerik.Reporting.TextBox()
        Me.SubReportFloors = New Telerik.Reporting.SubReport()
        Me.ECUHeader = New Telerik.Reporting.TextBox()
        Me.SubReportECUs = New Telerik.Reporting.SubReport()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'FloorsHeader
        '
        Me.FloorsHeader.CanGrow = True
        Me.FloorsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.FloorsHeader.Name = "FloorsHeader"
        Me.FloorsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorsHeader.Style.Color = System.Drawing.Color.Navy
        Me.FloorsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.FloorsHeader.StyleName = "Caption"
        Me.FloorsHeader.Value = "= My.Localize(""Floors"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(4.6937499046325684R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BankName, Me.SubReportFloors, Me.FloorsHeader, Me.ECUHeader, Me.SubReportECUs})
        Me.Detail.Name = "Detail"
        '
        'BankName
        '
        Me.BankName.CanGrow = True
        Me.BankName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.59999990463256836R))
        Me.BankName.Name = "BankName"
        Me.BankName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.BankName.Style.Font.Bold = True
        Me.BankName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.BankName.StyleName = "Data"
        Me.BankName.Value = "= Fields.Name"
        '
        'SubReportFloors
        '
        Me.SubReportFloors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(2.2999999523162842R))
        Me.SubReportFloors.Name = "SubReportFloors"
        InstanceReportSource1.ReportDocument = Nothing
        Me.SubReportFloors.ReportSource = InstanceReportSource1
        Me.SubReportFloors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SubReportFloors.Style.Visible = True
        '
        'ECUHeader
        '
        Me.ECUHeader.CanGrow = True
        Me.ECUHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.50000017881393433R), Telerik.Reporting.Drawing.Unit.Cm(3.2999999523162842R))
        Me.ECUHeader.Name = "ECUHeader"
        Me.ECUHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ECUHeader.Style.Color = System.Drawing.Color.Navy
        Me.ECUHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.ECUHeader.StyleName = "Caption"
        Me.ECUHeader.Value = "= My.Localize(""AccessControlUnits"")"
        '
        'SubReportECUs
        '
        Me.SubReportECUs.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(4.09375R))
        Me.SubReportECUs.Name = "SubReportECUs"
        InstanceReportSource2.ReportDocument = Nothing
        Me.SubReportECUs.ReportSource = InstanceReportSource2
        Me.SubReportECUs.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SubReportECUs.Style.Visible = True
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.5R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TitleLine1, Me.ReportTitle, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""Banks"")"
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600000143051147R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'SiteBanks
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader})
        Me.Name = "SitePanels"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Navy
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule3.Style.Font.Bold = True
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule4.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        StyleRule4.Style.Color = System.Drawing.Color.Navy
        StyleRule4.Style.Font.Bold = True
        StyleRule4.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        StyleRule4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3, StyleRule4})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents BankName As Telerik.Reporting.TextBox
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents FloorsHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Sits at 2.3 cm, just under the floors caption (1.5 cm plus 0.6 cm high), so it prints below
    ''' its heading.
    ''' </summary>
    Friend WithEvents SubReportFloors As Telerik.Reporting.SubReport
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents ECUHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportECUs As Telerik.Reporting.SubReport
End Class
