''' <summary>
''' The site setup report's access control units, one detail row per panel of the Panels table;
''' the executive groups sub-report is filtered to the row's PanelID.
''' </summary>
Public Class SitePanels
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PanelNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelName As Telerik.Reporting.TextBox
    Friend WithEvents SerialNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents SerialNumber As Telerik.Reporting.TextBox
    Friend WithEvents PanelTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents PanelType As Telerik.Reporting.TextBox
    Friend WithEvents CommsNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommsName As Telerik.Reporting.TextBox
    Friend WithEvents MasterSerialNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents MasterSerialNumber As Telerik.Reporting.TextBox
    Friend WithEvents SubReportExecutiveGroupsHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportExecutiveGroups As Telerik.Reporting.SubReport

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim instanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PanelNameHeader = New Telerik.Reporting.TextBox()
        Me.PanelName = New Telerik.Reporting.TextBox()
        Me.SerialNumberHeader = New Telerik.Reporting.TextBox()
        Me.SerialNumber = New Telerik.Reporting.TextBox()
        Me.PanelTypeHeader = New Telerik.Reporting.TextBox()
        Me.PanelType = New Telerik.Reporting.TextBox()
        Me.CommsNameHeader = New Telerik.Reporting.TextBox()
        Me.CommsName = New Telerik.Reporting.TextBox()
        Me.MasterSerialNumberHeader = New Telerik.Reporting.TextBox()
        Me.MasterSerialNumber = New Telerik.Reporting.TextBox()
        Me.SubReportExecutiveGroupsHeader = New Telerik.Reporting.TextBox()
        Me.SubReportExecutiveGroups = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.PanelNameHeader, Me.SerialNumberHeader, Me.PanelTypeHeader, Me.CommsNameHeader, Me.MasterSerialNumberHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""AccessControlUnits"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'PanelNameHeader
        '
        Me.PanelNameHeader.CanGrow = True
        Me.PanelNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.PanelNameHeader.Name = "PanelNameHeader"
        Me.PanelNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.PanelNameHeader.StyleName = "Caption"
        Me.PanelNameHeader.Value = "= My.Localize(""Name"")"
        '
        'PanelName
        '
        Me.PanelName.CanGrow = True
        Me.PanelName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PanelName.Name = "PanelName"
        Me.PanelName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.PanelName.StyleName = "Data"
        Me.PanelName.Value = "=Fields.Name"
        '
        'SerialNumberHeader
        '
        Me.SerialNumberHeader.CanGrow = True
        Me.SerialNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SerialNumberHeader.Name = "SerialNumberHeader"
        Me.SerialNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SerialNumberHeader.StyleName = "Caption"
        Me.SerialNumberHeader.Value = "= My.Localize(""SerialNumber"")"
        '
        'SerialNumber
        '
        Me.SerialNumber.CanGrow = True
        Me.SerialNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SerialNumber.Name = "SerialNumber"
        Me.SerialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SerialNumber.StyleName = "Data"
        Me.SerialNumber.Value = "=Fields.SerialNumber"
        '
        'PanelTypeHeader
        '
        Me.PanelTypeHeader.CanGrow = True
        Me.PanelTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.PanelTypeHeader.Name = "PanelTypeHeader"
        Me.PanelTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.PanelTypeHeader.StyleName = "Caption"
        Me.PanelTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'PanelType
        '
        Me.PanelType.CanGrow = True
        Me.PanelType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PanelType.Name = "PanelType"
        Me.PanelType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.PanelType.StyleName = "Data"
        Me.PanelType.Value = "= My.PanelType(Fields.Type)"
        '
        'CommsNameHeader
        '
        Me.CommsNameHeader.CanGrow = True
        Me.CommsNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.CommsNameHeader.Name = "CommsNameHeader"
        Me.CommsNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.CommsNameHeader.StyleName = "Caption"
        Me.CommsNameHeader.Value = "= My.Localize(""CommunicationServer"")"
        '
        'CommsName
        '
        Me.CommsName.CanGrow = True
        Me.CommsName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.CommsName.Name = "CommsName"
        Me.CommsName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.CommsName.StyleName = "Data"
        Me.CommsName.Value = "=Fields.CommsName"
        '
        'MasterSerialNumberHeader
        '
        Me.MasterSerialNumberHeader.CanGrow = True
        Me.MasterSerialNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.MasterSerialNumberHeader.Name = "MasterSerialNumberHeader"
        Me.MasterSerialNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.MasterSerialNumberHeader.StyleName = "Caption"
        Me.MasterSerialNumberHeader.Value = "= My.Localize(""CommsMaster"")"
        '
        'MasterSerialNumber
        '
        Me.MasterSerialNumber.CanGrow = True
        Me.MasterSerialNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(16.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.MasterSerialNumber.Name = "MasterSerialNumber"
        Me.MasterSerialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.MasterSerialNumber.StyleName = "Data"
        Me.MasterSerialNumber.Value = "=Fields.MasterSerialNumber"
        '
        'Detail
        '
        Me.SubReportExecutiveGroupsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportExecutiveGroupsHeader.Name = "SubReportExecutiveGroupsHeader"
        Me.SubReportExecutiveGroupsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportExecutiveGroupsHeader.StyleName = "Caption"
        Me.SubReportExecutiveGroupsHeader.Value = "= My.Localize(""ExecutiveGroups"")"
        Me.SubReportExecutiveGroups.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2R))
        Me.SubReportExecutiveGroups.Name = "SubReportExecutiveGroups"
        instanceReportSource1.ReportDocument = Nothing
        Me.SubReportExecutiveGroups.ReportSource = instanceReportSource1
        Me.SubReportExecutiveGroups.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PanelName, Me.SerialNumber, Me.PanelType, Me.CommsName, Me.MasterSerialNumber, Me.SubReportExecutiveGroupsHeader, Me.SubReportExecutiveGroups})
        Me.Detail.Name = "Detail"
        '
        'SitePanels
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "SitePanels"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("SubReportTitle")})
        styleRule3.Style.Color = System.Drawing.Color.Navy
        styleRule3.Style.Font.Bold = True
        styleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        styleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2, styleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
