Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' The 19 cm report width fits Letter paper with 1.27 cm margins: 21.59 − 2 × 1.27 = 19.05 cm,
''' leaving 0.05 cm spare.
''' </summary>
Public Class BestAvailableGuestRanges
    Inherits Telerik.Reporting.Report
    Friend WithEvents pageHeaderSection As Telerik.Reporting.PageHeaderSection
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents pageFooterSection As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Centred on the page because 6.985 + 5 / 2 ≈ 9.5 cm, half of the 19 cm width.
    ''' </summary>
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its right edge falls at 13.996 + 5 ≈ 19 cm, so right-aligned page text meets the report
    ''' edge.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Column headers sit in the report header, so they print once rather than on every page; their
    ''' widths of 6.5 + 6.5 + 6.0 cm span 0 to 19 cm, and each detail box starts at its header's x
    ''' (0, 6.5, 13 cm).
    ''' </summary>
    Friend WithEvents GuestCardNumberStartHeader As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardNumberStopHeader As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardRangeHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The detail boxes read data fields of the same names, so the data source must supply
    ''' GuestCardNumberStart, GuestCardNumberStop and GuestCardRange.
    ''' </summary>
    Friend WithEvents GuestCardNumberStart As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardNumberStop As Telerik.Reporting.TextBox
    Friend WithEvents GuestCardRange As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    ''' <summary>
    ''' InitializeComponent creates, places and styles every section and box, and adds them to the
    ''' report between BeginInit and EndInit.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestAvailableGuestRanges))
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.pageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.GuestCardNumberStart = New Telerik.Reporting.TextBox()
        Me.GuestCardNumberStop = New Telerik.Reporting.TextBox()
        Me.GuestCardRange = New Telerik.Reporting.TextBox()
        Me.pageFooterSection = New Telerik.Reporting.PageFooterSection()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.GuestCardNumberStartHeader = New Telerik.Reporting.TextBox()
        Me.GuestCardNumberStopHeader = New Telerik.Reporting.TextBox()
        Me.GuestCardRangeHeader = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'pageHeaderSection
        '
        Me.pageHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R)
        Me.pageHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.pageHeaderSection.Name = "pageHeaderSection"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanShrink = False
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(15.19999885559082R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Value = "= My.Localize(""BestAvailableGuestRangesReport"")"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6002001166343689R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GuestCardNumberStart, Me.GuestCardNumberStop, Me.GuestCardRange})
        Me.detail.Name = "detail"
        '
        'GuestCardNumberStart
        '
        Me.GuestCardNumberStart.CanGrow = True
        Me.GuestCardNumberStart.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.GuestCardNumberStart.Name = "GuestCardNumberStart"
        Me.GuestCardNumberStart.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStart.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.GuestCardNumberStart.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardNumberStart.StyleName = "Data"
        Me.GuestCardNumberStart.Value = "= Fields.GuestCardNumberStart"
        '
        'GuestCardNumberStop
        '
        Me.GuestCardNumberStop.CanGrow = True
        Me.GuestCardNumberStop.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.500000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.00020024616969749331R))
        Me.GuestCardNumberStop.Name = "GuestCardNumberStop"
        Me.GuestCardNumberStop.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStop.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.GuestCardNumberStop.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardNumberStop.StyleName = "Data"
        Me.GuestCardNumberStop.Value = "= Fields.GuestCardNumberStop"
        '
        'GuestCardRange
        '
        Me.GuestCardRange.CanGrow = True
        Me.GuestCardRange.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.000201225280762R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.GuestCardRange.Name = "GuestCardRange"
        Me.GuestCardRange.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardRange.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.GuestCardRange.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardRange.StyleName = "Data"
        Me.GuestCardRange.Value = "= Fields.GuestCardRange"
        '
        'pageFooterSection
        '
        Me.pageFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.pageFooterSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.AuroraVersion, Me.ReportTime, Me.PageNumber})
        Me.pageFooterSection.Name = "pageFooterSection"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.984999656677246R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.996458053588867R), Telerik.Reporting.Drawing.Unit.Cm(0.09999994933605194R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportHeaderSection
        '
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.5R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName, Me.GuestCardNumberStartHeader, Me.GuestCardNumberStopHeader, Me.GuestCardRangeHeader})
        Me.ReportHeaderSection.Name = "ReportHeaderSection"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SiteName.Style.Visible = True
        '
        'GuestCardNumberStartHeader
        '
        Me.GuestCardNumberStartHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.GuestCardNumberStartHeader.Name = "GuestCardNumberStartHeader"
        Me.GuestCardNumberStartHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.499800205230713R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStartHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GuestCardNumberStartHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.[Double]
        Me.GuestCardNumberStartHeader.Style.Color = System.Drawing.Color.Navy
        Me.GuestCardNumberStartHeader.Style.Font.Bold = True
        Me.GuestCardNumberStartHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.GuestCardNumberStartHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GuestCardNumberStartHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardNumberStartHeader.Value = "= My.Localize(""GuestCardNumberStart"")"
        '
        'GuestCardNumberStopHeader
        '
        Me.GuestCardNumberStopHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.500000476837158R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.GuestCardNumberStopHeader.Name = "GuestCardNumberStopHeader"
        Me.GuestCardNumberStopHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.500000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardNumberStopHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GuestCardNumberStopHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.[Double]
        Me.GuestCardNumberStopHeader.Style.Color = System.Drawing.Color.Navy
        Me.GuestCardNumberStopHeader.Style.Font.Bold = True
        Me.GuestCardNumberStopHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.GuestCardNumberStopHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GuestCardNumberStopHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardNumberStopHeader.Value = "= My.Localize(""GuestCardNumberStop"")"
        '
        'GuestCardRangeHeader
        '
        Me.GuestCardRangeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(1.7999999523162842R))
        Me.GuestCardRangeHeader.Name = "GuestCardRangeHeader"
        Me.GuestCardRangeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GuestCardRangeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GuestCardRangeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.[Double]
        Me.GuestCardRangeHeader.Style.Color = System.Drawing.Color.Navy
        Me.GuestCardRangeHeader.Style.Font.Bold = True
        Me.GuestCardRangeHeader.Style.LineColor = System.Drawing.Color.Empty
        Me.GuestCardRangeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.GuestCardRangeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GuestCardRangeHeader.Value = "= My.Localize(""GuestCardRange"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.ScaleProportional
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'BestAvailableGuestRanges
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeaderSection, Me.detail, Me.pageFooterSection, Me.ReportHeaderSection})
        Me.Name = "BestAvailableGuestRanges"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        styleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        styleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
