Partial Class CumulativeHoursDayDetails
    Inherits Telerik.Reporting.Report

    'NOTE: The following procedure is required by the telerik Reporting Designer
    'It can be modified using the telerik Reporting Designer.  
    'Do not modify it using the code editor.
    Private Sub InitializeComponent()
        Dim group5 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter3 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim reportParameter4 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule9 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule10 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.InTime = New Telerik.Reporting.TextBox()
        Me.OutTime = New Telerik.Reporting.TextBox()
        Me.TotalTime = New Telerik.Reporting.TextBox()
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
        Me.GroupHeader.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.GroupHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Right = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.None
        Me.GroupHeader.Style.Visible = False
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.InTime, Me.OutTime, Me.TotalTime})
        Me.Detail.Name = "Detail"
        '
        'InTime
        '
        Me.InTime.CanGrow = True
        Me.InTime.Format = ""
        Me.InTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.InTime.Name = "InTime"
        Me.InTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.InTime.StyleName = "Data"
        Me.InTime.Value = "= Fields.InTime"
        '
        'OutTime
        '
        Me.OutTime.CanGrow = True
        Me.OutTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.OutTime.Name = "OutTime"
        Me.OutTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OutTime.StyleName = "Data"
        Me.OutTime.Value = "=Fields.OutTime"
        '
        'TotalTime
        '
        Me.TotalTime.CanGrow = True
        Me.TotalTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.TotalTime.Name = "TotalTime"
        Me.TotalTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TotalTime.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.TotalTime.StyleName = "Data"
        Me.TotalTime.Value = "= Fields.TotalTime"
        '
        'CumulativeHoursDayDetails
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.PersonID", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        Me.Filters.Add(New Telerik.Reporting.Filter("=Fields.CurrentDate", Telerik.Reporting.FilterOperator.Equal, "=Parameters.CurrentDate.Value"))
        group5.GroupFooter = Me.GroupFooter
        group5.GroupHeader = Me.GroupHeader
        group5.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group5})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "CumulativeHoursDayDetails"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter3.Name = "PersonID"
        reportParameter4.Name = "CurrentDate"
        reportParameter4.Type = Telerik.Reporting.ReportParameterType.DateTime
        Me.ReportParameters.Add(reportParameter3)
        Me.ReportParameters.Add(reportParameter4)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule9.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule9.Style.Font.Bold = True
        styleRule9.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule10.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule10.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule9, styleRule10})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(17R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents InTime As Telerik.Reporting.TextBox
    Friend WithEvents OutTime As Telerik.Reporting.TextBox
    Friend WithEvents TotalTime As Telerik.Reporting.TextBox
End Class
