Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing

''' <summary>
''' Prints one block per Fields.Group_ID, with its header repeated on every page. Columns start at
''' 0.5, 6.5, 11 and 15 cm with widths 6, 4.5, 4 and 4, ending at 19 cm, the report width.
''' </summary>
Public Class GroupAccess
    Inherits Telerik.Reporting.Report
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents Group1 As Telerik.Reporting.Group
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Right-aligned from 14 to 19 cm, it shows the text My.ReportPages builds from the current
    ''' page number and the page count. The footer's three 5 cm boxes sit at 0–5, 7–12 and 14–19 cm.
    ''' </summary>
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    ''' <summary>
    ''' NOW() is evaluated when the report renders, not when it is constructed.
    ''' </summary>
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents Group2 As Telerik.Reporting.Group
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Prints blank unless its Value is set.
    ''' </summary>
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Shows My.CredentialNumber(Fields.Number) rather than the raw field.
    ''' </summary>
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents PeopleHeader As Telerik.Reporting.TextBox
    Friend WithEvents OptionalField As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Has no report document until one is assigned, so no readers print.
    ''' </summary>
    Friend WithEvents SubReportReaders As Telerik.Reporting.SubReport
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Its Value is set to an empty string, so the optional column has no caption unless one is
    ''' assigned.
    ''' </summary>
    Friend WithEvents OptionalFieldHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The PNG is loaded from the resource "ReportImage.Value" and stretched to 113 by 34 pixels.
    ''' </summary>
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox

    Private Sub InitializeComponent()
        Dim instanceReportSource1 As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(GroupAccess))
        Dim reportGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.SubReportReaders = New Telerik.Reporting.SubReport()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.PeopleHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.OptionalFieldHeader = New Telerik.Reporting.TextBox()
        Me.PersonTypeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.OptionalField = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(1.100000023841858R)
        Me.GroupFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SubReportReaders})
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = True
        '
        'SubReportReaders
        '
        Me.SubReportReaders.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5027083158493042R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.SubReportReaders.Name = "SubReportReaders"
        instanceReportSource1.ReportDocument = Nothing
        Me.SubReportReaders.ReportSource = instanceReportSource1
        Me.SubReportReaders.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.PeopleHeader, Me.CredentialHeader, Me.OptionalFieldHeader, Me.PersonTypeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = True
        '
        'GroupName
        '
        Me.GroupName.Action = Nothing
        Me.GroupName.CanGrow = True
        Me.GroupName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupName.Style.Color = System.Drawing.Color.Navy
        Me.GroupName.Style.Font.Bold = True
        Me.GroupName.Style.Font.Name = "Arial"
        Me.GroupName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.StyleName = ""
        Me.GroupName.Value = "=Fields.GroupName"
        '
        'PeopleHeader
        '
        Me.PeopleHeader.CanGrow = True
        Me.PeopleHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.4999999403953552R), Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R))
        Me.PeopleHeader.Name = "PeopleHeader"
        Me.PeopleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PeopleHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.PeopleHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.PeopleHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PeopleHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PeopleHeader.Style.Color = System.Drawing.Color.Navy
        Me.PeopleHeader.Style.Font.Bold = True
        Me.PeopleHeader.Style.Font.Name = "Arial"
        Me.PeopleHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PeopleHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PeopleHeader.StyleName = ""
        Me.PeopleHeader.Value = "= My.Localize(""People"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R))
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.CredentialHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.CredentialHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.Font.Name = "Arial"
        Me.CredentialHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialHeader.StyleName = ""
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'OptionalFieldHeader
        '
        Me.OptionalFieldHeader.CanGrow = True
        Me.OptionalFieldHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R))
        Me.OptionalFieldHeader.Name = "OptionalFieldHeader"
        Me.OptionalFieldHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.OptionalFieldHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.OptionalFieldHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.OptionalFieldHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.OptionalFieldHeader.Style.Color = System.Drawing.Color.Navy
        Me.OptionalFieldHeader.Style.Font.Bold = True
        Me.OptionalFieldHeader.Style.Font.Name = "Arial"
        Me.OptionalFieldHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.OptionalFieldHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldHeader.StyleName = ""
        Me.OptionalFieldHeader.Value = ""
        '
        'PersonTypeHeader
        '
        Me.PersonTypeHeader.CanGrow = True
        Me.PersonTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(1.599799394607544R))
        Me.PersonTypeHeader.Name = "PersonTypeHeader"
        Me.PersonTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonTypeHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.PersonTypeHeader.Style.BorderColor.Default = System.Drawing.SystemColors.Highlight
        Me.PersonTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.PersonTypeHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonTypeHeader.Style.Color = System.Drawing.Color.Navy
        Me.PersonTypeHeader.Style.Font.Bold = True
        Me.PersonTypeHeader.Style.Font.Name = "Arial"
        Me.PersonTypeHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonTypeHeader.StyleName = ""
        Me.PersonTypeHeader.Value = "= My.Localize(""PersonType"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.Credential, Me.OptionalField, Me.PersonType})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "= Fields.PersonName"
        '
        'Credential
        '
        Me.Credential.Action = Nothing
        Me.Credential.CanGrow = True
        Me.Credential.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.Credential.Style.Font.Name = "Arial"
        Me.Credential.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'OptionalField
        '
        Me.OptionalField.Action = Nothing
        Me.OptionalField.CanGrow = True
        Me.OptionalField.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.OptionalField.Name = "OptionalField"
        Me.OptionalField.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.OptionalField.Style.Font.Name = "Arial"
        Me.OptionalField.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.OptionalField.StyleName = "Data"
        Me.OptionalField.Value = "= Fields.OptionalField"
        '
        'PersonType
        '
        Me.PersonType.Action = Nothing
        Me.PersonType.CanGrow = True
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonType.Style.Font.Name = "Arial"
        Me.PersonType.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonType.StyleName = "Data"
        Me.PersonType.Value = "= Fields.PersonType"
        '
        'PageHeader
        '
        Me.PageHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.6999998092651367R)
        Me.PageHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.SiteName, Me.ReportImage})
        Me.PageHeader.Name = "PageHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""GroupAccessReport"")"
        '
        'SiteName
        '
        Me.SiteName.Action = Nothing
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.0R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.Color = System.Drawing.Color.Navy
        Me.SiteName.Style.Font.Bold = True
        Me.SiteName.Style.Font.Name = "Arial"
        Me.SiteName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.SiteName.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.SiteName.StyleName = ""
        Me.SiteName.Value = ""
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PageNumber, Me.ReportTime, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Double
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(13.999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.10000035166740417R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'ReportTime
        '
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000035166740417R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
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
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = resources.GetObject("ReportImage.Value")
        '
        'Group
        '
        reportGroup.GroupFooter = Me.GroupFooter
        reportGroup.GroupHeader = Me.GroupHeader
        reportGroup.Groupings.Add(New Telerik.Reporting.Grouping("=Fields.Group_ID"))
        reportGroup.Name = "Group"
        '
        'GroupAccess
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {reportGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageHeader, Me.Detail, Me.PageFooter})
        Me.Name = "GroupAccess"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub

    ''' <summary>
    ''' InitializeComponent leaves SiteName and the subreport's document empty, so these must be set
    ''' after construction.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

End Class
