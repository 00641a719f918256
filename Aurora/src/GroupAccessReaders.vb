''' <summary>
''' The group access report's readers and floors of one group (Readers table), with their time zone;
''' the caller adds the Group parameter and the Group_ID filter, and may fill the schedules sub-report of each row's time zone.
''' </summary>
Public Class GroupAccessReaders
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReaderNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReaderName As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneName As Telerik.Reporting.TextBox
    Friend WithEvents SubReportSchedulesHeader As Telerik.Reporting.TextBox
    Friend WithEvents SubReportSchedules As Telerik.Reporting.SubReport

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
        Me.ReaderNameHeader = New Telerik.Reporting.TextBox()
        Me.ReaderName = New Telerik.Reporting.TextBox()
        Me.TimeZoneNameHeader = New Telerik.Reporting.TextBox()
        Me.TimeZoneName = New Telerik.Reporting.TextBox()
        Me.SubReportSchedulesHeader = New Telerik.Reporting.TextBox()
        Me.SubReportSchedules = New Telerik.Reporting.SubReport()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.ReaderNameHeader, Me.TimeZoneNameHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""Readers"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'ReaderNameHeader
        '
        Me.ReaderNameHeader.CanGrow = True
        Me.ReaderNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.ReaderNameHeader.Name = "ReaderNameHeader"
        Me.ReaderNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReaderNameHeader.StyleName = "Caption"
        Me.ReaderNameHeader.Value = "= My.Localize(""Reader"")"
        '
        'ReaderName
        '
        Me.ReaderName.CanGrow = True
        Me.ReaderName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ReaderName.Name = "ReaderName"
        Me.ReaderName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReaderName.StyleName = "Data"
        Me.ReaderName.Value = "=Fields.ReaderName"
        '
        'TimeZoneNameHeader
        '
        Me.TimeZoneNameHeader.CanGrow = True
        Me.TimeZoneNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.TimeZoneNameHeader.Name = "TimeZoneNameHeader"
        Me.TimeZoneNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TimeZoneNameHeader.StyleName = "Caption"
        Me.TimeZoneNameHeader.Value = "= My.Localize(""TimeZone"")"
        '
        'TimeZoneName
        '
        Me.TimeZoneName.CanGrow = True
        Me.TimeZoneName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TimeZoneName.Name = "TimeZoneName"
        Me.TimeZoneName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TimeZoneName.StyleName = "Data"
        Me.TimeZoneName.Value = "=Fields.TimeZoneName"
        '
        'Detail
        '
        Me.SubReportSchedulesHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportSchedulesHeader.Name = "SubReportSchedulesHeader"
        Me.SubReportSchedulesHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.SubReportSchedulesHeader.StyleName = "Caption"
        Me.SubReportSchedulesHeader.Value = "= My.Localize(""Schedules"")"
        Me.SubReportSchedules.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2R))
        Me.SubReportSchedules.Name = "SubReportSchedules"
        instanceReportSource1.ReportDocument = Nothing
        Me.SubReportSchedules.ReportSource = instanceReportSource1
        Me.SubReportSchedules.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReaderName, Me.TimeZoneName, Me.SubReportSchedulesHeader, Me.SubReportSchedules})
        Me.Detail.Name = "Detail"
        '
        'GroupAccessReaders
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "GroupAccessReaders"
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
