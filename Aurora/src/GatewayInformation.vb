''' <summary>
''' The gateway information report: one detail row per gateway (Gateway table), with its routers
''' and wireless ePlex doors in sub-reports that RouterDT and EPlexDoorDT fill.
''' </summary>
Public Class GatewayInformation
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents GatewayNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GatewayName As Telerik.Reporting.TextBox
    Friend WithEvents GatewayNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents GatewayNumber As Telerik.Reporting.TextBox
    Friend WithEvents LastPolledHeader As Telerik.Reporting.TextBox
    Friend WithEvents LastPolled As Telerik.Reporting.TextBox
    Friend WithEvents SubReportRoutersHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportRouters As Telerik.Reporting.SubReport
    Friend WithEvents SubReportEPlexDoorsHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportEPlexDoors As Telerik.Reporting.SubReport

    ''' <summary>Routers of the report's gateways (Router table); each gateway row shows those whose ParentNumber is its Number.</summary>
    Public Property RouterDT As DataTable
        Get
            Return _routerDT
        End Get
        Set(value As DataTable)
            _routerDT = value
            Me.SubReportRouters.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New GatewayInformationRouters() With {.DataSource = value}}
            Me.SubReportRouters.ReportSource.Parameters.Add(New Telerik.Reporting.Parameter("GatewayNumber", "= CStr(Fields.Number)"))
        End Set
    End Property
    Private _routerDT As DataTable

    ''' <summary>Wireless ePlex doors (EPlexDoor table); each gateway row shows those whose Gateway_ID is its ID.</summary>
    Public Property EPlexDoorDT As DataTable
        Get
            Return _ePlexDoorDT
        End Get
        Set(value As DataTable)
            _ePlexDoorDT = value
            Me.SubReportEPlexDoors.ReportSource = New Telerik.Reporting.InstanceReportSource() With {.ReportDocument = New GatewayInformationEPlexDoors() With {.DataSource = value}}
            Me.SubReportEPlexDoors.ReportSource.Parameters.Add(New Telerik.Reporting.Parameter("GatewayID", "= CStr(Fields.ID)"))
        End Set
    End Property
    Private _ePlexDoorDT As DataTable

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim instanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GatewayNameHeader = New Telerik.Reporting.TextBox()
        Me.GatewayName = New Telerik.Reporting.TextBox()
        Me.GatewayNumberHeader = New Telerik.Reporting.TextBox()
        Me.GatewayNumber = New Telerik.Reporting.TextBox()
        Me.LastPolledHeader = New Telerik.Reporting.TextBox()
        Me.LastPolled = New Telerik.Reporting.TextBox()
        Me.SubReportRoutersHeader = New Telerik.Reporting.TextBox()
        Me.SubReportRouters = New Telerik.Reporting.SubReport()
        Me.SubReportEPlexDoorsHeader = New Telerik.Reporting.TextBox()
        Me.SubReportEPlexDoors = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.GatewayNameHeader, Me.GatewayNumberHeader, Me.LastPolledHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""Gateways"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'GatewayNameHeader
        '
        Me.GatewayNameHeader.CanGrow = True
        Me.GatewayNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.GatewayNameHeader.Name = "GatewayNameHeader"
        Me.GatewayNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.GatewayNameHeader.StyleName = "Caption"
        Me.GatewayNameHeader.Value = "= My.Localize(""Name"")"
        '
        'GatewayName
        '
        Me.GatewayName.CanGrow = True
        Me.GatewayName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GatewayName.Name = "GatewayName"
        Me.GatewayName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.GatewayName.StyleName = "Data"
        Me.GatewayName.Value = "=Fields.Name"
        '
        'GatewayNumberHeader
        '
        Me.GatewayNumberHeader.CanGrow = True
        Me.GatewayNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.GatewayNumberHeader.Name = "GatewayNumberHeader"
        Me.GatewayNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.GatewayNumberHeader.StyleName = "Caption"
        Me.GatewayNumberHeader.Value = "= My.Localize(""Number"")"
        '
        'GatewayNumber
        '
        Me.GatewayNumber.CanGrow = True
        Me.GatewayNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GatewayNumber.Name = "GatewayNumber"
        Me.GatewayNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.GatewayNumber.StyleName = "Data"
        Me.GatewayNumber.Value = "=Fields.Number"
        '
        'LastPolledHeader
        '
        Me.LastPolledHeader.CanGrow = True
        Me.LastPolledHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.LastPolledHeader.Name = "LastPolledHeader"
        Me.LastPolledHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolledHeader.StyleName = "Caption"
        Me.LastPolledHeader.Value = "= My.Localize(""LastPolled"")"
        '
        'LastPolled
        '
        Me.LastPolled.CanGrow = True
        Me.LastPolled.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.LastPolled.Name = "LastPolled"
        Me.LastPolled.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolled.StyleName = "Data"
        Me.LastPolled.Value = "=Fields.LastPolled"
        '
        'Detail
        '
        Me.SubReportRoutersHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportRoutersHeader.Name = "SubReportRoutersHeader"
        Me.SubReportRoutersHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportRoutersHeader.StyleName = "Caption"
        Me.SubReportRoutersHeader.Value = "= My.Localize(""Routers"")"
        Me.SubReportRouters.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2R))
        Me.SubReportRouters.Name = "SubReportRouters"
        instanceReportSource1.ReportDocument = Nothing
        Me.SubReportRouters.ReportSource = instanceReportSource1
        Me.SubReportRouters.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportEPlexDoorsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.SubReportEPlexDoorsHeader.Name = "SubReportEPlexDoorsHeader"
        Me.SubReportEPlexDoorsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportEPlexDoorsHeader.StyleName = "Caption"
        Me.SubReportEPlexDoorsHeader.Value = "= My.Localize(""EPlexDoors"")"
        Me.SubReportEPlexDoors.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(2.6R))
        Me.SubReportEPlexDoors.Name = "SubReportEPlexDoors"
        instanceReportSource2.ReportDocument = Nothing
        Me.SubReportEPlexDoors.ReportSource = instanceReportSource2
        Me.SubReportEPlexDoors.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(3.4R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GatewayName, Me.GatewayNumber, Me.LastPolled, Me.SubReportRoutersHeader, Me.SubReportRouters, Me.SubReportEPlexDoorsHeader, Me.SubReportEPlexDoors})
        Me.Detail.Name = "Detail"
        '
        'GatewayInformation
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "GatewayInformation"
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
''' <summary>
''' GatewayInformation's routers sub-report: the rows whose ParentNumber is the GatewayNumber parameter.
''' </summary>
Public Class GatewayInformationRouters
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents RouterNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents RouterName As Telerik.Reporting.TextBox
    Friend WithEvents RouterNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents RouterNumber As Telerik.Reporting.TextBox
    Friend WithEvents LastPolledHeader As Telerik.Reporting.TextBox
    Friend WithEvents LastPolled As Telerik.Reporting.TextBox
    Friend WithEvents SignalStrengthHeader As Telerik.Reporting.TextBox
    Friend WithEvents SignalStrength As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.RouterNameHeader = New Telerik.Reporting.TextBox()
        Me.RouterName = New Telerik.Reporting.TextBox()
        Me.RouterNumberHeader = New Telerik.Reporting.TextBox()
        Me.RouterNumber = New Telerik.Reporting.TextBox()
        Me.LastPolledHeader = New Telerik.Reporting.TextBox()
        Me.LastPolled = New Telerik.Reporting.TextBox()
        Me.SignalStrengthHeader = New Telerik.Reporting.TextBox()
        Me.SignalStrength = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.RouterNameHeader, Me.RouterNumberHeader, Me.LastPolledHeader, Me.SignalStrengthHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""Routers"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'RouterNameHeader
        '
        Me.RouterNameHeader.CanGrow = True
        Me.RouterNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.RouterNameHeader.Name = "RouterNameHeader"
        Me.RouterNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.RouterNameHeader.StyleName = "Caption"
        Me.RouterNameHeader.Value = "= My.Localize(""Name"")"
        '
        'RouterName
        '
        Me.RouterName.CanGrow = True
        Me.RouterName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.RouterName.Name = "RouterName"
        Me.RouterName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.RouterName.StyleName = "Data"
        Me.RouterName.Value = "=Fields.Name"
        '
        'RouterNumberHeader
        '
        Me.RouterNumberHeader.CanGrow = True
        Me.RouterNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.RouterNumberHeader.Name = "RouterNumberHeader"
        Me.RouterNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.RouterNumberHeader.StyleName = "Caption"
        Me.RouterNumberHeader.Value = "= My.Localize(""Number"")"
        '
        'RouterNumber
        '
        Me.RouterNumber.CanGrow = True
        Me.RouterNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.RouterNumber.Name = "RouterNumber"
        Me.RouterNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.RouterNumber.StyleName = "Data"
        Me.RouterNumber.Value = "=Fields.Number"
        '
        'LastPolledHeader
        '
        Me.LastPolledHeader.CanGrow = True
        Me.LastPolledHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.LastPolledHeader.Name = "LastPolledHeader"
        Me.LastPolledHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolledHeader.StyleName = "Caption"
        Me.LastPolledHeader.Value = "= My.Localize(""LastPolled"")"
        '
        'LastPolled
        '
        Me.LastPolled.CanGrow = True
        Me.LastPolled.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.LastPolled.Name = "LastPolled"
        Me.LastPolled.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolled.StyleName = "Data"
        Me.LastPolled.Value = "=Fields.LastPolled"
        '
        'SignalStrengthHeader
        '
        Me.SignalStrengthHeader.CanGrow = True
        Me.SignalStrengthHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SignalStrengthHeader.Name = "SignalStrengthHeader"
        Me.SignalStrengthHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SignalStrengthHeader.StyleName = "Caption"
        Me.SignalStrengthHeader.Value = "= My.Localize(""SignalStrength"")"
        '
        'SignalStrength
        '
        Me.SignalStrength.CanGrow = True
        Me.SignalStrength.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SignalStrength.Name = "SignalStrength"
        Me.SignalStrength.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SignalStrength.StyleName = "Data"
        Me.SignalStrength.Value = "=Fields.SignalStrength"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.RouterName, Me.RouterNumber, Me.LastPolled, Me.SignalStrength})
        Me.Detail.Name = "Detail"
        '
        'GatewayInformationRouters
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.ParentNumber)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.GatewayNumber.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "GatewayInformationRouters"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "GatewayNumber"
        Me.ReportParameters.Add(reportParameter1)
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
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class

''' <summary>
''' GatewayInformation's ePlex doors sub-report: the rows whose Gateway_ID is the GatewayID parameter.
''' </summary>
Public Class GatewayInformationEPlexDoors
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents SiteNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents DoorGroupNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorGroupName As Telerik.Reporting.TextBox
    Friend WithEvents DoorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorName As Telerik.Reporting.TextBox
    Friend WithEvents LastPolledHeader As Telerik.Reporting.TextBox
    Friend WithEvents LastPolled As Telerik.Reporting.TextBox
    Friend WithEvents SignalStrengthHeader As Telerik.Reporting.TextBox
    Friend WithEvents SignalStrength As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.SiteNameHeader = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.DoorGroupNameHeader = New Telerik.Reporting.TextBox()
        Me.DoorGroupName = New Telerik.Reporting.TextBox()
        Me.DoorNameHeader = New Telerik.Reporting.TextBox()
        Me.DoorName = New Telerik.Reporting.TextBox()
        Me.LastPolledHeader = New Telerik.Reporting.TextBox()
        Me.LastPolled = New Telerik.Reporting.TextBox()
        Me.SignalStrengthHeader = New Telerik.Reporting.TextBox()
        Me.SignalStrength = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.SiteNameHeader, Me.DoorGroupNameHeader, Me.DoorNameHeader, Me.LastPolledHeader, Me.SignalStrengthHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""EPlexDoors"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'SiteNameHeader
        '
        Me.SiteNameHeader.CanGrow = True
        Me.SiteNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SiteNameHeader.Name = "SiteNameHeader"
        Me.SiteNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SiteNameHeader.StyleName = "Caption"
        Me.SiteNameHeader.Value = "= My.Localize(""Site"")"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "=Fields.SiteName"
        '
        'DoorGroupNameHeader
        '
        Me.DoorGroupNameHeader.CanGrow = True
        Me.DoorGroupNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.DoorGroupNameHeader.Name = "DoorGroupNameHeader"
        Me.DoorGroupNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DoorGroupNameHeader.StyleName = "Caption"
        Me.DoorGroupNameHeader.Value = "= My.Localize(""DoorGroup"")"
        '
        'DoorGroupName
        '
        Me.DoorGroupName.CanGrow = True
        Me.DoorGroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.DoorGroupName.Name = "DoorGroupName"
        Me.DoorGroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DoorGroupName.StyleName = "Data"
        Me.DoorGroupName.Value = "=Fields.DGName"
        '
        'DoorNameHeader
        '
        Me.DoorNameHeader.CanGrow = True
        Me.DoorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.DoorNameHeader.Name = "DoorNameHeader"
        Me.DoorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DoorNameHeader.StyleName = "Caption"
        Me.DoorNameHeader.Value = "= My.Localize(""Name"")"
        '
        'DoorName
        '
        Me.DoorName.CanGrow = True
        Me.DoorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.DoorName.Name = "DoorName"
        Me.DoorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.DoorName.StyleName = "Data"
        Me.DoorName.Value = "=Fields.Name"
        '
        'LastPolledHeader
        '
        Me.LastPolledHeader.CanGrow = True
        Me.LastPolledHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.LastPolledHeader.Name = "LastPolledHeader"
        Me.LastPolledHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolledHeader.StyleName = "Caption"
        Me.LastPolledHeader.Value = "= My.Localize(""LastPolled"")"
        '
        'LastPolled
        '
        Me.LastPolled.CanGrow = True
        Me.LastPolled.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.LastPolled.Name = "LastPolled"
        Me.LastPolled.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.LastPolled.StyleName = "Data"
        Me.LastPolled.Value = "=Fields.LastPolled"
        '
        'SignalStrengthHeader
        '
        Me.SignalStrengthHeader.CanGrow = True
        Me.SignalStrengthHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.SignalStrengthHeader.Name = "SignalStrengthHeader"
        Me.SignalStrengthHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SignalStrengthHeader.StyleName = "Caption"
        Me.SignalStrengthHeader.Value = "= My.Localize(""SignalStrength"")"
        '
        'SignalStrength
        '
        Me.SignalStrength.CanGrow = True
        Me.SignalStrength.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.SignalStrength.Name = "SignalStrength"
        Me.SignalStrength.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SignalStrength.StyleName = "Data"
        Me.SignalStrength.Value = "=Fields.SignalStrength"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.DoorGroupName, Me.DoorName, Me.LastPolled, Me.SignalStrength})
        Me.Detail.Name = "Detail"
        '
        'GatewayInformationEPlexDoors
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.Gateway_ID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.GatewayID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "GatewayInformationEPlexDoors"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "GatewayID"
        Me.ReportParameters.Add(reportParameter1)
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
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
