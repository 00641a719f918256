Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' Rows are kept only where TimeZoneID, converted to text, equals the TimeZoneID parameter. The
''' header starts hidden, and a formatting rule shows it only when DoorName is not empty.
''' </summary>
Public Class SiteScheduleFPI
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Lays out a Telerik report listing DoorName, the My.Direction text and PanelName per row
    ''' beneath localized captions and a title. The constructor builds all sections, styles and the
    ''' TimeZoneID parameter in one InitializeComponent pass.
    ''' </summary>
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Readers, Direction and ACUName sit at 0, 6 and 8.5 cm, the same x positions as their header
    ''' captions, so columns align.
    ''' </summary>
    Friend WithEvents Readers As Telerik.Reporting.TextBox
    Friend WithEvents Direction As Telerik.Reporting.TextBox
    Friend WithEvents ACUName As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents ACUNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents DirectionHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReadersHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportFooterSection As Telerik.Reporting.ReportFooterSection

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim ReportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.Readers = New Telerik.Reporting.TextBox()
        Me.Direction = New Telerik.Reporting.TextBox()
        Me.ACUName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ACUNameHeader = New Telerik.Reporting.TextBox()
        Me.DirectionHeader = New Telerik.Reporting.TextBox()
        Me.ReadersHeader = New Telerik.Reporting.TextBox()
        Me.ReportFooterSection = New Telerik.Reporting.ReportFooterSection()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Readers, Me.Direction, Me.ACUName})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'Readers
        '
        Me.Readers.CanGrow = True
        Me.Readers.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Inch(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Readers.Name = "Readers"
        Me.Readers.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Readers.StyleName = "Data"
        Me.Readers.Value = "= Fields.DoorName"
        '
        'Direction
        '
        Me.Direction.CanGrow = True
        Me.Direction.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Direction.Name = "Direction"
        Me.Direction.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Direction.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.Direction.StyleName = "Data"
        Me.Direction.Value = "= My.Direction(Fields.Direction)"
        '
        'ACUName
        '
        Me.ACUName.CanGrow = True
        Me.ACUName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ACUName.Name = "ACUName"
        Me.ACUName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACUName.StyleName = "Data"
        Me.ACUName.Value = "=Fields.PanelName"
        '
        'ReportHeader
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=IsNull(Fields.DoorName, '')", Telerik.Reporting.FilterOperator.NotEqual, ""))
        FormattingRule1.Style.Visible = True
        Me.ReportHeader.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0999999046325684R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ACUNameHeader, Me.DirectionHeader, Me.ReadersHeader})
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.BorderColor.[Default] = System.Drawing.SystemColors.Highlight
        Me.ReportHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.ReportHeader.Style.Color = System.Drawing.Color.Black
        Me.ReportHeader.Style.LineColor = System.Drawing.Color.Black
        Me.ReportHeader.Style.LineWidth = Telerik.Reporting.Drawing.Unit.Point(1R)
        Me.ReportHeader.Style.Visible = False
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(14.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""FirstPersonIn"")"
        '
        'ACUNameHeader
        '
        Me.ACUNameHeader.CanGrow = True
        Me.ACUNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(8.5R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.ACUNameHeader.Name = "ACUNameHeader"
        Me.ACUNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ACUNameHeader.StyleName = "Caption"
        Me.ACUNameHeader.Value = "= My.Localize(""ACU"")"
        '
        'DirectionHeader
        '
        Me.DirectionHeader.CanGrow = True
        Me.DirectionHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.DirectionHeader.Name = "DirectionHeader"
        Me.DirectionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DirectionHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.DirectionHeader.StyleName = "Caption"
        Me.DirectionHeader.Value = "= My.Localize(""Direction"")"
        '
        'ReadersHeader
        '
        Me.ReadersHeader.CanGrow = True
        Me.ReadersHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Inch(0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.ReadersHeader.Name = "ReadersHeader"
        Me.ReadersHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReadersHeader.StyleName = "Caption"
        Me.ReadersHeader.Value = "= My.Localize(""Readers"")"
        '
        'ReportFooterSection
        '
        Me.ReportFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.ReportFooterSection.Name = "ReportFooterSection"
        '
        'SiteScheduleFPI
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZoneID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.TimeZoneID.Value"))
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader, Me.ReportFooterSection})
        Me.Name = "SiteScheduleFPI"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        ReportParameter1.Name = "TimeZoneID"
        ReportParameter1.Text = "TimeZoneID"
        Me.ReportParameters.Add(ReportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Title")})
        StyleRule1.Style.Color = System.Drawing.Color.Black
        StyleRule1.Style.Font.Bold = True
        StyleRule1.Style.Font.Italic = False
        StyleRule1.Style.Font.Name = "Arial"
        StyleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        StyleRule1.Style.Font.Strikeout = False
        StyleRule1.Style.Font.Underline = False
        StyleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        StyleRule2.Style.Color = System.Drawing.Color.Black
        StyleRule2.Style.Font.Bold = True
        StyleRule2.Style.Font.Name = "Arial"
        StyleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        StyleRule3.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        StyleRule3.Style.Font.Name = "Arial"
        StyleRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        StyleRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1, StyleRule2, StyleRule3})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(14.5R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

End Class
