Partial Class BestDoorAccess
    ''' <summary>
    ''' Required method for telerik Reporting designer support -
    ''' do not change the following procedure manually.
    ''' </summary>
    Private Sub InitializeComponent()
        Dim tableGroup13 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim tableGroup14 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim tableGroup15 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim tableGroup16 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim tableGroup17 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(BestDoorAccess))
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.PersonHeader = New Telerik.Reporting.TextBox()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.GroupHeader = New Telerik.Reporting.TextBox()
        Me.ScheduleHeader = New Telerik.Reporting.TextBox()
        Me.pageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.detail = New Telerik.Reporting.DetailSection()
        Me.BestDoorHeader = New Telerik.Reporting.TextBox()
        Me.DoorDetailsTable = New Telerik.Reporting.Table()
        Me.Person = New Telerik.Reporting.TextBox()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.Schedule = New Telerik.Reporting.TextBox()
        Me.pageFooterSection = New Telerik.Reporting.PageFooterSection()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.ReportHeaderSection = New Telerik.Reporting.ReportHeaderSection()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'PersonHeader
        '
        Me.PersonHeader.Name = "PersonHeader"
        Me.PersonHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.PersonHeader.Style.Color = System.Drawing.Color.Navy
        Me.PersonHeader.Style.Font.Bold = True
        Me.PersonHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonHeader.Value = "= My.Localize(""Person"")"
        '
        'CredentialHeader
        '
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.75R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.CredentialHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'GroupHeader
        '
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.GroupHeader.Style.Color = System.Drawing.Color.Navy
        Me.GroupHeader.Style.Font.Bold = True
        Me.GroupHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupHeader.Value = "= My.Localize(""Group"")"
        '
        'ScheduleHeader
        '
        Me.ScheduleHeader.Name = "ScheduleHeader"
        Me.ScheduleHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.75R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.ScheduleHeader.Style.Color = System.Drawing.Color.Navy
        Me.ScheduleHeader.Style.Font.Bold = True
        Me.ScheduleHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.ScheduleHeader.Value = "= My.Localize(""Schedule"")"
        '
        'pageHeaderSection
        '
        Me.pageHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(1.6999999284744263R)
        Me.pageHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.ReportImage})
        Me.pageHeaderSection.Name = "pageHeaderSection"
        '
        'ReportTitle
        '
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13.0R), Telerik.Reporting.Drawing.Unit.Cm(0.8999999761581421R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Value = "= My.Localize(""BestDoorAccessReport"")"
        '
        'detail
        '
        Me.detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.500000238418579R)
        Me.detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.BestDoorHeader, Me.DoorDetailsTable})
        Me.detail.KeepTogether = True
        Me.detail.Name = "detail"
        '
        'BestDoorHeader
        '
        Me.BestDoorHeader.CanGrow = True
        Me.BestDoorHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5000001788139343R))
        Me.BestDoorHeader.Multiline = False
        Me.BestDoorHeader.Name = "BestDoorHeader"
        Me.BestDoorHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.BestDoorHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.BestDoorHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.BestDoorHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.BestDoorHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.BestDoorHeader.Style.Color = System.Drawing.Color.Navy
        Me.BestDoorHeader.Style.Font.Bold = True
        Me.BestDoorHeader.Style.Font.Name = "Arial"
        Me.BestDoorHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.BestDoorHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.BestDoorHeader.Value = "=Fields.Name"
        '
        'DoorDetailsTable
        '
        Me.DoorDetailsTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R)))
        Me.DoorDetailsTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R)))
        Me.DoorDetailsTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.750000476837158R)))
        Me.DoorDetailsTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.750000476837158R)))
        Me.DoorDetailsTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.21653544902801514R)))
        Me.DoorDetailsTable.Body.SetCellContent(0, 0, Me.Person)
        Me.DoorDetailsTable.Body.SetCellContent(0, 1, Me.Credential)
        Me.DoorDetailsTable.Body.SetCellContent(0, 2, Me.GroupName)
        Me.DoorDetailsTable.Body.SetCellContent(0, 3, Me.Schedule)
        tableGroup13.Name = "tableGroup"
        tableGroup13.ReportItem = Me.PersonHeader
        tableGroup14.Name = "tableGroup1"
        tableGroup14.ReportItem = Me.CredentialHeader
        tableGroup15.Name = "tableGroup2"
        tableGroup15.ReportItem = Me.GroupHeader
        tableGroup16.Name = "group"
        tableGroup16.ReportItem = Me.ScheduleHeader
        Me.DoorDetailsTable.ColumnGroups.Add(tableGroup13)
        Me.DoorDetailsTable.ColumnGroups.Add(tableGroup14)
        Me.DoorDetailsTable.ColumnGroups.Add(tableGroup15)
        Me.DoorDetailsTable.ColumnGroups.Add(tableGroup16)
        Me.DoorDetailsTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Person, Me.Credential, Me.GroupName, Me.Schedule, Me.PersonHeader, Me.CredentialHeader, Me.GroupHeader, Me.ScheduleHeader})
        Me.DoorDetailsTable.KeepTogether = False
        Me.DoorDetailsTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000000953674316R))
        Me.DoorDetailsTable.Name = "DoorDetailsTable"
        tableGroup17.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        tableGroup17.Name = "detailTableGroup"
        Me.DoorDetailsTable.RowGroups.Add(tableGroup17)
        Me.DoorDetailsTable.RowHeadersPrintOnEveryPage = True
        Me.DoorDetailsTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Inch(0.43307092785835266R))
        '
        'Person
        '
        Me.Person.Name = "Person"
        Me.Person.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.Person.Value = "=Fields.PersonName"
        '
        'Credential
        '
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.749999523162842R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.Credential.Value = "=Fields.Number"
        '
        'GroupName
        '
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.750000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.GroupName.Value = "=Fields.GroupName"
        '
        'Schedule
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e-0000-0000-0000-0000846e966e"))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e-2400-2400-2400-2400846e966e"))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e-2401-2401-2401-2401846e966e"))
        FormattingRule3.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        Me.Schedule.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2, FormattingRule3})
        Me.Schedule.Name = "Schedule"
        Me.Schedule.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.750000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.Schedule.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.Schedule.Value = "=Fields.TimeZoneName"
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
        Me.ReportHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(1.100000262260437R)
        Me.ReportHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.SiteName})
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
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'BestDoorAccess
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.pageHeaderSection, Me.detail, Me.pageFooterSection, Me.ReportHeaderSection})
        Me.Name = "BestDoorAccess"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.White
        StyleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.TextItemBase)), New Telerik.Reporting.Drawing.TypeSelector(GetType(Telerik.Reporting.HtmlTextBox))})
        StyleRule1.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        StyleRule1.Style.Padding.Right = Telerik.Reporting.Drawing.Unit.Point(2.0R)
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {StyleRule1})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents pageHeaderSection As Telerik.Reporting.PageHeaderSection
    Friend WithEvents detail As Telerik.Reporting.DetailSection
    Friend WithEvents pageFooterSection As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents BestDoorHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorDetailsTable As Telerik.Reporting.Table
    Friend WithEvents Person As Telerik.Reporting.TextBox
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents PersonHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportHeaderSection As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents Schedule As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeader As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
End Class
