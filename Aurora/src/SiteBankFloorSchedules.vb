''' <summary>
''' The site setup report's floor schedules: one row per floor of each bank (BankFloors table),
''' with the time zone that the floor follows.
''' </summary>
Public Class SiteBankFloorSchedules
    Inherits Telerik.Reporting.Report

    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine As Telerik.Reporting.Shape
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents BankNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents BankName As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNumber As Telerik.Reporting.TextBox
    Friend WithEvents FloorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorName As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents TimeZoneName As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine = New Telerik.Reporting.Shape()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.BankNameHeader = New Telerik.Reporting.TextBox()
        Me.BankName = New Telerik.Reporting.TextBox()
        Me.FloorNumberHeader = New Telerik.Reporting.TextBox()
        Me.FloorNumber = New Telerik.Reporting.TextBox()
        Me.FloorNameHeader = New Telerik.Reporting.TextBox()
        Me.FloorName = New Telerik.Reporting.TextBox()
        Me.TimeZoneNameHeader = New Telerik.Reporting.TextBox()
        Me.TimeZoneName = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine, Me.BankNameHeader, Me.FloorNumberHeader, Me.FloorNameHeader, Me.TimeZoneNameHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.ReportTitle.StyleName = "SubReportTitle"
        Me.ReportTitle.Value = "= My.Localize(""FloorSchedules"")"
        Me.TitleLine.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1.0R))
        Me.TitleLine.Name = "TitleLine"
        Me.TitleLine.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.13R))
        Me.TitleLine.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'BankNameHeader
        '
        Me.BankNameHeader.CanGrow = True
        Me.BankNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.BankNameHeader.Name = "BankNameHeader"
        Me.BankNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.BankNameHeader.StyleName = "Caption"
        Me.BankNameHeader.Value = "= My.Localize(""Bank"")"
        '
        'BankName
        '
        Me.BankName.CanGrow = True
        Me.BankName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.BankName.Name = "BankName"
        Me.BankName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.BankName.StyleName = "Data"
        Me.BankName.Value = "=Fields.BankName"
        '
        'FloorNumberHeader
        '
        Me.FloorNumberHeader.CanGrow = True
        Me.FloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FloorNumberHeader.Name = "FloorNumberHeader"
        Me.FloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FloorNumberHeader.StyleName = "Caption"
        Me.FloorNumberHeader.Value = "= My.Localize(""Number"")"
        '
        'FloorNumber
        '
        Me.FloorNumber.CanGrow = True
        Me.FloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FloorNumber.Name = "FloorNumber"
        Me.FloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FloorNumber.StyleName = "Data"
        Me.FloorNumber.Value = "=Fields.Number"
        '
        'FloorNameHeader
        '
        Me.FloorNameHeader.CanGrow = True
        Me.FloorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.FloorNameHeader.Name = "FloorNameHeader"
        Me.FloorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FloorNameHeader.StyleName = "Caption"
        Me.FloorNameHeader.Value = "= My.Localize(""Floor"")"
        '
        'FloorName
        '
        Me.FloorName.CanGrow = True
        Me.FloorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.FloorName.Name = "FloorName"
        Me.FloorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.FloorName.StyleName = "Data"
        Me.FloorName.Value = "=Fields.Name"
        '
        'TimeZoneNameHeader
        '
        Me.TimeZoneNameHeader.CanGrow = True
        Me.TimeZoneNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3R))
        Me.TimeZoneNameHeader.Name = "TimeZoneNameHeader"
        Me.TimeZoneNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TimeZoneNameHeader.StyleName = "Caption"
        Me.TimeZoneNameHeader.Value = "= My.Localize(""TimeZone"")"
        '
        'TimeZoneName
        '
        Me.TimeZoneName.CanGrow = True
        Me.TimeZoneName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.TimeZoneName.Name = "TimeZoneName"
        Me.TimeZoneName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.TimeZoneName.StyleName = "Data"
        Me.TimeZoneName.Value = "=Fields.TimeZoneName"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BankName, Me.FloorNumber, Me.FloorName, Me.TimeZoneName})
        Me.Detail.Name = "Detail"
        '
        'SiteBankFloorSchedules
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportHeader, Me.Detail})
        Me.Name = "SiteBankFloorSchedules"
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
