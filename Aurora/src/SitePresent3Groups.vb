''' <summary>
''' Lists only rows whose ReaderID, as text, equals the ReaderID parameter. The range column prints
''' Type plus one, so Type 0 shows as 1.
''' </summary>
Public Class SitePresent3Groups
    Inherits Telerik.Reporting.Report

    ''' <summary>
    ''' Calling InitializeComponent builds the whole layout: a caption row that repeats on every
    ''' page, one detail row per record, a hidden zero-height footer, and the Caption and Data style
    ''' rules.
    ''' </summary>
    Public Sub New()
        'This call is required by the designer.
        Me.InitializeComponent()
        'Add any initialization after the InitializeComponent() call.
    End Sub

    'Required by the Telerik Reporting designer
    Private Sub InitializeComponent()
        Dim group4 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim reportParameter1 As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.GroupNameHeader = New Telerik.Reporting.TextBox()
        Me.GroupRangeHeader = New Telerik.Reporting.TextBox()
        Me.ReaderNumberHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.GroupRange = New Telerik.Reporting.TextBox()
        Me.ReaderNumber = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupNameHeader, Me.GroupRangeHeader, Me.ReaderNumberHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'GroupNameHeader
        '
        Me.GroupNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupNameHeader.Name = "GroupNameHeader"
        Me.GroupNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupNameHeader.StyleName = "Caption"
        Me.GroupNameHeader.Value = "= My.Localize(""Group"")"
        '
        'GroupRangeHeader
        '
        Me.GroupRangeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupRangeHeader.Name = "GroupRangeHeader"
        Me.GroupRangeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupRangeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GroupRangeHeader.StyleName = "Caption"
        Me.GroupRangeHeader.Value = "= My.Localize(""Range"")"
        '
        'ReaderNumberHeader
        '
        Me.ReaderNumberHeader.CanGrow = True
        Me.ReaderNumberHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumberHeader.Name = "ReaderNumberHeader"
        Me.ReaderNumberHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumberHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReaderNumberHeader.StyleName = "Caption"
        Me.ReaderNumberHeader.Value = "#"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.GroupRange, Me.ReaderNumber})
        Me.Detail.Name = "Detail"
        '
        'GroupName
        '
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(8.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupName.StyleName = "Data"
        Me.GroupName.Value = "=Fields.Name"
        '
        'GroupRange
        '
        Me.GroupRange.CanGrow = True
        Me.GroupRange.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GroupRange.Name = "GroupRange"
        Me.GroupRange.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.0R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.GroupRange.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GroupRange.StyleName = "Data"
        Me.GroupRange.Value = "=CInt(Fields.Type)+1"
        '
        'ReaderNumber
        '
        Me.ReaderNumber.CanGrow = True
        Me.ReaderNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.ReaderNumber.Name = "ReaderNumber"
        Me.ReaderNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.5R), Telerik.Reporting.Drawing.Unit.Cm(0.60000002384185791R))
        Me.ReaderNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.ReaderNumber.StyleName = "Data"
        Me.ReaderNumber.Value = "= Format('# {0:D3}', Fields.Number)"
        '
        'SitePresent3Groups
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.ReaderID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.ReaderID." &
                    "Value"))
        group4.GroupFooter = Me.GroupFooter
        group4.GroupHeader = Me.GroupHeader
        group4.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group4})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "SitePresent3Groups"
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        reportParameter1.Name = "ReaderID"
        Me.ReportParameters.Add(reportParameter1)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.BackgroundColor = System.Drawing.Color.Empty
        styleRule1.Style.BorderColor.Default = System.Drawing.Color.Black
        styleRule1.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        styleRule1.Style.BorderWidth.Default = Telerik.Reporting.Drawing.Unit.Pixel(1.0R)
        styleRule1.Style.Color = System.Drawing.Color.Black
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.Font.Name = "Arial"
        styleRule1.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        styleRule2.Style.Font.Name = "Arial"
        styleRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        styleRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(11.5R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' The group header and the report's Items share this section, and its solid bottom border sets
    ''' the captions apart.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Shares the 1.5 cm left edge and 8 cm width of GroupNameHeader, so the values line up under
    ''' their caption.
    ''' </summary>
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents GroupNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupRangeHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupRange As Telerik.Reporting.TextBox
    Friend WithEvents ReaderNumberHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Number is padded to three digits, so 7 prints as "# 007".
    ''' </summary>
    Friend WithEvents ReaderNumber As Telerik.Reporting.TextBox
End Class
