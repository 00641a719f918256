''' <summary>
''' Rows are kept only where CStr(Fields.BankID) equals the BankID parameter, compared as text.
''' </summary>
Public Class SiteBankECUs
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' The page header has zero height, so the column captions print only once, in the report
    ''' header.
    ''' </summary>
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection

    Friend WithEvents Detail As Telerik.Reporting.DetailSection

    ''' <summary>
    ''' Data columns start at 0, 8 and 11 cm, lining up with their header captions.
    ''' </summary>
    Friend WithEvents ECUName As Telerik.Reporting.TextBox

    ''' <summary>
    ''' Its solid bottom border, in the system highlight colour, underlines the captions.
    ''' </summary>
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection

    Friend WithEvents PanelTypeHeader As Telerik.Reporting.TextBox

    Friend WithEvents SerialNumberHeader As Telerik.Reporting.TextBox

    Friend WithEvents ECUNameHeader As Telerik.Reporting.TextBox

    Friend WithEvents SerialNumber As Telerik.Reporting.TextBox

    ''' <summary>
    ''' It spans 11 to 17.9999 cm, inside the 18 cm report width, and shows My.PanelType applied to
    ''' the raw PanelType field.
    ''' </summary>
    Friend WithEvents PanelType As Telerik.Reporting.TextBox

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ECUName = New Telerik.Reporting.TextBox()
        Me.SerialNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PanelTypeHeader = New Telerik.Reporting.TextBox()
        Me.SerialNumberHeader = New Telerik.Reporting.TextBox()
        Me.ECUNameHeader = New Telerik.Reporting.TextBox()
        Me.PanelType = New Telerik.Reporting.TextBox()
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
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ECUName, Me.SerialNumber, Me.PanelType})
        Me.Detail.Name = "Detail"
        '
        'ECUName
        '
        Me.ECUName.CanGrow = True
        Me.ECUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ECUName.Name = "ECUName"
        Me.ECUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ECUName.StyleName = "Data"
        Me.ECUName.Value = "=Fields.Name"
        '
        'SerialNumber
        '
        Me.SerialNumber.CanGrow = True
        Me.SerialNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SerialNumber.Name = "SerialNumber"
        Me.SerialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SerialNumber.StyleName = "Data"
        Me.SerialNumber.Value = "=Fields.SerialNumber"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PanelTypeHeader, Me.SerialNumberHeader, Me.ECUNameHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'PanelTypeHeader
        '
        Me.PanelTypeHeader.CanGrow = True
        Me.PanelTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PanelTypeHeader.Name = "PanelTypeHeader"
        Me.PanelTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PanelTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PanelTypeHeader.StyleName = "Caption"
        Me.PanelTypeHeader.Value = "= My.Localize(""Type"")"
        '
        'SerialNumberHeader
        '
        Me.SerialNumberHeader.CanGrow = True
        Me.SerialNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.SerialNumberHeader.Name = "SerialNumberHeader"
        Me.SerialNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.SerialNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.SerialNumberHeader.StyleName = "Caption"
        Me.SerialNumberHeader.Value = "= My.Localize(""SerialNumber"")"
        '
        'ECUNameHeader
        '
        Me.ECUNameHeader.CanGrow = True
        Me.ECUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ECUNameHeader.Name = "ECUNameHeader"
        Me.ECUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ECUNameHeader.StyleName = "Caption"
        Me.ECUNameHeader.Value = "= My.Localize(""Name"")"
        '
        'PanelType
        '
        Me.PanelType.CanGrow = True
        Me.PanelType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PanelType.Name = "PanelType"
        Me.PanelType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.9998993873596191R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.PanelType.StyleName = "Data"
        Me.PanelType.Value = "= My.PanelType(Fields.PanelType)"
        '
        'SiteBankECUs
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.BankID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.BankID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageHeader, Me.Detail, Me.ReportHeader})
        Me.Name = "SiteBankECUs"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "BankID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(18R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
