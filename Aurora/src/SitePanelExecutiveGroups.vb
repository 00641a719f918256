''' <summary>
''' Lists only rows whose PanelID, compared as text, equals the PanelID parameter.
''' </summary>
Public Class SitePanelExecutiveGroups
    Inherits Telerik.Reporting.Report
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    ''' <summary>
    ''' One detail row per data row: the number box spans 0 to 1.5 cm and the name box 1.5 to 12 cm,
    ''' filling the 12 cm report width.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Shows the number padded to three digits, e.g. 7 prints "# 007".
    ''' </summary>
    Friend WithEvents GroupNumber As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    ''' <summary>
    ''' Printed once at the top, in the bold Caption style, with text returned by My.Localize for
    ''' the key ExecutiveAccessGroups.
    ''' </summary>
    Friend WithEvents ExecutiveAccessGroupsHeader As Telerik.Reporting.TextBox
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(SitePanelExecutiveGroups))
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection
        Me.Detail = New Telerik.Reporting.DetailSection
        Me.GroupNumber = New Telerik.Reporting.TextBox
        Me.GroupName = New Telerik.Reporting.TextBox
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection
        Me.ExecutiveAccessGroupsHeader = New Telerik.Reporting.TextBox
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        'PageHeader
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0)
        Me.PageHeader.Name = "PageHeader"
        'Detail
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000020265579224)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNumber, Me.GroupName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        'GroupNumber
        Me.GroupNumber.CanGrow = True
        Me.GroupNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.GroupNumber.Name = "GroupNumber"
        Me.GroupNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.GroupNumber.StyleName = "Data"
        Me.GroupNumber.Value = "= Format('# {0:D3}', Fields.Number)"
        'GroupName
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.5), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.GroupName.StyleName = "Data"
        Me.GroupName.Value = "=Fields.Name"
        'ReportHeader
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.80000007152557373)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ExecutiveAccessGroupsHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        'ExecutiveAccessGroupsHeader
        Me.ExecutiveAccessGroupsHeader.CanGrow = True
        Me.ExecutiveAccessGroupsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0.20000004768371582))
        Me.ExecutiveAccessGroupsHeader.Name = "ExecutiveAccessGroupsHeader"
        Me.ExecutiveAccessGroupsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791))
        Me.ExecutiveAccessGroupsHeader.StyleName = "Caption"
        Me.ExecutiveAccessGroupsHeader.Value = "= My.Localize(""ExecutiveAccessGroups"")"
        'SitePanelExecutiveGroups
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.PanelID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PanelID.Val" & _
                    "ue"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageHeader, Me.Detail, Me.ReportHeader})
        Me.Name = "SitePanelExecutiveGroups"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0), Telerik.Reporting.Drawing.Unit.Cm(0))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "PanelID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Navy
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14)
        StyleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule3.Style.Font.Bold = True
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(12)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' The PanelID parameter and its filter exist only after InitializeComponent runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
