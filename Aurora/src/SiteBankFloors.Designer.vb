Partial Class SiteBankFloors
    Inherits Telerik.Reporting.Report
    Private Sub InitializeComponent()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.FloorNumber = New Telerik.Reporting.TextBox()
        Me.FloorName = New Telerik.Reporting.TextBox()
        Me.PhysicalFloorNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.FloorNumberHeader = New Telerik.Reporting.TextBox()
        Me.PhysicalFloorNumberHeader = New Telerik.Reporting.TextBox()
        Me.FloorNameHeader = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PageHeader.Name = "PageHeader"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000020265579224R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.FloorNumber, Me.FloorName, Me.PhysicalFloorNumber})
        Me.Detail.Name = "Detail"
        '
        'FloorNumber
        '
        Me.FloorNumber.CanGrow = True
        Me.FloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNumber.Name = "FloorNumber"
        Me.FloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.FloorNumber.StyleName = "Data"
        Me.FloorNumber.Value = "= Format('# {0:D2}', Fields.Number)"
        '
        'FloorName
        '
        Me.FloorName.CanGrow = True
        Me.FloorName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorName.Name = "FloorName"
        Me.FloorName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorName.StyleName = "Data"
        Me.FloorName.Value = "=Fields.Name"
        '
        'PhysicalFloorNumber
        '
        Me.PhysicalFloorNumber.CanGrow = True
        Me.PhysicalFloorNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PhysicalFloorNumber.Name = "PhysicalFloorNumber"
        Me.PhysicalFloorNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PhysicalFloorNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PhysicalFloorNumber.StyleName = "Data"
        Me.PhysicalFloorNumber.Value = "=Fields.PhysicalFloorNumber"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.FloorNumberHeader, Me.PhysicalFloorNumberHeader, Me.FloorNameHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'FloorNumberHeader
        '
        Me.FloorNumberHeader.CanGrow = True
        Me.FloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNumberHeader.Name = "FloorNumberHeader"
        Me.FloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.FloorNumberHeader.StyleName = "Caption"
        Me.FloorNumberHeader.Value = "#"
        '
        'PhysicalFloorNumberHeader
        '
        Me.PhysicalFloorNumberHeader.CanGrow = True
        Me.PhysicalFloorNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PhysicalFloorNumberHeader.Name = "PhysicalFloorNumberHeader"
        Me.PhysicalFloorNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PhysicalFloorNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.PhysicalFloorNumberHeader.StyleName = "Caption"
        Me.PhysicalFloorNumberHeader.Value = "= My.Localize(""Number"")"
        '
        'FloorNameHeader
        '
        Me.FloorNameHeader.CanGrow = True
        Me.FloorNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.FloorNameHeader.Name = "FloorNameHeader"
        Me.FloorNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.FloorNameHeader.StyleName = "Caption"
        Me.FloorNameHeader.Value = "= My.Localize(""Name"")"
        '
        'SiteBankFloors
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.BankID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.BankID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageHeader, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteBankFloors"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "BankID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(12R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents FloorNumber As Telerik.Reporting.TextBox
    Friend WithEvents FloorName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents FloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents PhysicalFloorNumberHeader As Telerik.Reporting.TextBox
    Friend WithEvents FloorNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents PhysicalFloorNumber As Telerik.Reporting.TextBox

End Class
