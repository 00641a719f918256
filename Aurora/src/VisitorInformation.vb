''' <summary>
''' One visitor per page: the detail section breaks the page after each row. The four sub-reports
''' start with no report document, so they render nothing until one is assigned.
''' </summary>
Public Class VisitorInformation
    Inherits Telerik.Reporting.Report

    Private Sub InitializeComponent()
        Dim instanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource2 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource3 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim instanceReportSource4 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(VisitorInformation))
        Dim labels1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.SubReportOptionalFields = New Telerik.Reporting.SubReport()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.SubReportCredentials = New Telerik.Reporting.SubReport()
        Me.ExtendedEntry = New Telerik.Reporting.CheckBox()
        Me.Active = New Telerik.Reporting.CheckBox()
        Me.SubReportHistory = New Telerik.Reporting.SubReport()
        Me.SubReportVisits = New Telerik.Reporting.SubReport()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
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
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.GroupHeader.Style.Visible = False
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(6.100000381469727R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportOptionalFields, Me.PersonName, Me.SubReportCredentials, Me.ExtendedEntry, Me.Active, Me.SubReportHistory, Me.SubReportVisits, Me.PersonType})
        Me.Detail.Name = "Detail"
        Me.Detail.PageBreak = Telerik.Reporting.PageBreak.After
        Me.Detail.Style.BackgroundColor = System.Drawing.Color.Transparent
        '
        'SubReportOptionalFields
        '
        Me.SubReportOptionalFields.KeepTogether = False
        Me.SubReportOptionalFields.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.5R))
        Me.SubReportOptionalFields.Name = "SubReportOptionalFields"
        instanceReportSource1.ReportDocument = Nothing
        Me.SubReportOptionalFields.ReportSource = instanceReportSource1
        Me.SubReportOptionalFields.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportOptionalFields.Style.Font.Strikeout = False
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(14.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Style.Color = System.Drawing.Color.Navy
        Me.PersonName.Style.Font.Bold = True
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.PersonName.StyleName = ""
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'SubReportCredentials
        '
        Me.SubReportCredentials.KeepTogether = False
        Me.SubReportCredentials.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(3.5R))
        Me.SubReportCredentials.Name = "SubReportCredentials"
        instanceReportSource2.ReportDocument = Nothing
        Me.SubReportCredentials.ReportSource = instanceReportSource2
        Me.SubReportCredentials.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportCredentials.Style.Font.Strikeout = False
        '
        'ExtendedEntry
        '
        Me.ExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.ExtendedEntry.Name = "ExtendedEntry"
        Me.ExtendedEntry.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ExtendedEntry.Style.Color = System.Drawing.Color.Black
        Me.ExtendedEntry.Style.Font.Bold = True
        Me.ExtendedEntry.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ExtendedEntry.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ExtendedEntry.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ExtendedEntry.Text = "= My.Localize(""ExtendedEntry"")"
        Me.ExtendedEntry.Value = "= Fields.Accessibility"
        '
        'Active
        '
        Me.Active.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.Active.Name = "Active"
        Me.Active.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Active.Style.Color = System.Drawing.Color.Black
        Me.Active.Style.Font.Bold = True
        Me.Active.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Active.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.Active.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Active.Text = "= My.Localize(""Active"")"
        Me.Active.Value = "= Fields.IsActive"
        '
        'SubReportHistory
        '
        Me.SubReportHistory.KeepTogether = False
        Me.SubReportHistory.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(5.5R))
        Me.SubReportHistory.Name = "SubReportHistory"
        instanceReportSource3.ReportDocument = Nothing
        Me.SubReportHistory.ReportSource = instanceReportSource3
        Me.SubReportHistory.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportHistory.Style.Font.Strikeout = False
        '
        'SubReportVisits
        '
        Me.SubReportVisits.KeepTogether = False
        Me.SubReportVisits.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(4.5R))
        Me.SubReportVisits.Name = "SubReportVisits"
        instanceReportSource4.ReportDocument = Nothing
        Me.SubReportVisits.ReportSource = instanceReportSource4
        Me.SubReportVisits.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportVisits.Style.Font.Strikeout = False
        '
        'PersonType
        '
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(1.0R), Telerik.Reporting.Drawing.Unit.Cm(1.5R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonType.Style.Color = System.Drawing.Color.Black
        Me.PersonType.Style.Font.Bold = True
        Me.PersonType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.Visible = False
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.7000000476837158R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16.0R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""VisitorInformationReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'labels1
        '
        labels1.GroupFooter = Me.GroupFooter
        labels1.GroupHeader = Me.GroupHeader
        labels1.Name = "labelsGroup"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {labels1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageFooter, Me.ReportHeader, Me.Detail, Me.PageHeader})
        Me.Name = "VisitorInformation"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.Transparent
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    ''' <summary>
    ''' Both group sections are zero-height and hidden, so they add nothing to the printed page.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    ''' <summary>
    ''' Footer boxes sit at 0, 7 and 14 cm, each 5 cm wide, so PageNumber ends at the 19 cm report
    ''' width; ReportTime shows NOW() at render time.
    ''' </summary>
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Detail items sit in rows at 0.6, 1.5, 2.5, 3.5, 4.5 and 5.5 cm, each 0.6 cm tall, so the
    ''' last sub-report ends at the 6.1 cm section height.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents SubReportOptionalFields As Telerik.Reporting.SubReport
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents SubReportCredentials As Telerik.Reporting.SubReport
    ''' <summary>
    ''' Checked state is bound to Fields.Accessibility, and the caption is localized.
    ''' </summary>
    Friend WithEvents ExtendedEntry As Telerik.Reporting.CheckBox
    Friend WithEvents Active As Telerik.Reporting.CheckBox
    Friend WithEvents SubReportHistory As Telerik.Reporting.SubReport
    Friend WithEvents SubReportVisits As Telerik.Reporting.SubReport
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    ''' <summary>
    ''' Every section and item is created in InitializeComponent, so the fields stay Nothing until
    ''' this runs.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub
End Class
