Class PeopleList
    Inherits Telerik.Reporting.Report
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents PersonDetailSection As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    Friend WithEvents SiteName As Telerik.Reporting.TextBox
    Friend WithEvents PageHeaderSection As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents GroupHeaderSection As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooterSection As Telerik.Reporting.GroupFooterSection
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTable As Telerik.Reporting.Table
    Friend WithEvents Credential As Telerik.Reporting.TextBox
    Friend WithEvents CredentialType As Telerik.Reporting.TextBox
    Friend WithEvents CredentialHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonNameHeader As Telerik.Reporting.TextBox
    Friend WithEvents PersonTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents SiteHeader As Telerik.Reporting.TextBox
    Friend WithEvents EmptyHolder As Telerik.Reporting.TextBox
    Friend WithEvents CredentialValid As Telerik.Reporting.TextBox
    Friend WithEvents TextBox4 As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents CustomPersonIDHeader As Telerik.Reporting.TextBox
    Friend WithEvents CustomPersonID As Telerik.Reporting.TextBox
#Region "Component Designer generated code"
    Private Sub InitializeComponent()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PeopleList))
        Dim group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim styleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim styleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.CredentialHeader = New Telerik.Reporting.TextBox()
        Me.CredentialTypeHeader = New Telerik.Reporting.TextBox()
        Me.TextBox4 = New Telerik.Reporting.TextBox()
        Me.GroupFooterSection = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeaderSection = New Telerik.Reporting.GroupHeaderSection()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PersonDetailSection = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.SiteName = New Telerik.Reporting.TextBox()
        Me.CredentialTable = New Telerik.Reporting.Table()
        Me.Credential = New Telerik.Reporting.TextBox()
        Me.CredentialType = New Telerik.Reporting.TextBox()
        Me.CredentialValid = New Telerik.Reporting.TextBox()
        Me.EmptyHolder = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PageHeaderSection = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.PersonNameHeader = New Telerik.Reporting.TextBox()
        Me.PersonTypeHeader = New Telerik.Reporting.TextBox()
        Me.SiteHeader = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.CustomPersonIDHeader = New Telerik.Reporting.TextBox()
        Me.CustomPersonID = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'CredentialHeader
        '
        Me.CredentialHeader.CanGrow = True
        Me.CredentialHeader.Name = "CredentialHeader"
        Me.CredentialHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.500000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.CredentialHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialHeader.Style.Font.Bold = True
        Me.CredentialHeader.Style.LineColor = System.Drawing.Color.Black
        Me.CredentialHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialHeader.Style.Visible = True
        Me.CredentialHeader.StyleName = "Caption"
        Me.CredentialHeader.Value = "= My.Localize(""Credential"")"
        '
        'CredentialTypeHeader
        '
        Me.CredentialTypeHeader.CanGrow = True
        Me.CredentialTypeHeader.Name = "CredentialTypeHeader"
        Me.CredentialTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.CredentialTypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialTypeHeader.Style.Color = System.Drawing.Color.Black
        Me.CredentialTypeHeader.Style.Font.Bold = True
        Me.CredentialTypeHeader.Style.LineColor = System.Drawing.Color.Black
        Me.CredentialTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialTypeHeader.Style.Visible = True
        Me.CredentialTypeHeader.StyleName = "Caption"
        Me.CredentialTypeHeader.Value = "= My.Localize(""CredentialType"")"
        '
        'TextBox4
        '
        Me.TextBox4.CanGrow = True
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.TextBox4.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox4.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.TextBox4.Style.Color = System.Drawing.Color.Black
        Me.TextBox4.Style.Font.Bold = True
        Me.TextBox4.Style.LineColor = System.Drawing.Color.Black
        Me.TextBox4.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.TextBox4.Style.Visible = True
        Me.TextBox4.StyleName = "Caption"
        Me.TextBox4.Value = "= My.Localize(""ValidFrom"") + ' - ' + My.Localize(""ValidTo"")"
        '
        'GroupFooterSection
        '
        Me.GroupFooterSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupFooterSection.Name = "GroupFooterSection"
        Me.GroupFooterSection.Style.Visible = False
        '
        'GroupHeaderSection
        '
        Me.GroupHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.GroupHeaderSection.Name = "GroupHeaderSection"
        Me.GroupHeaderSection.PrintOnEveryPage = True
        '
        'PageFooter
        '
        Me.PageFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)
        Me.PageFooter.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTime, Me.PageNumber, Me.AuroraVersion})
        Me.PageFooter.Name = "PageFooter"
        Me.PageFooter.Style.BorderStyle.Top = Telerik.Reporting.Drawing.BorderType.Solid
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
        'PersonDetailSection
        '
        Me.PersonDetailSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.5R)
        Me.PersonDetailSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.PersonType, Me.SiteName, Me.CredentialTable, Me.EmptyHolder, Me.CustomPersonID})
        Me.PersonDetailSection.Name = "PersonDetailSection"
        Me.PersonDetailSection.PageBreak = Telerik.Reporting.PageBreak.None
        Me.PersonDetailSection.Style.BackgroundColor = System.Drawing.Color.Transparent
        '
        'PersonName
        '
        Me.PersonName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.PersonName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonName.StyleName = "Data"
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'PersonType
        '
        Me.PersonType.CanGrow = True
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonType.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonType.StyleName = "Data"
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'SiteName
        '
        Me.SiteName.CanGrow = True
        Me.SiteName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.SiteName.Name = "SiteName"
        Me.SiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.SiteName.StyleName = "Data"
        Me.SiteName.Value = "=Fields.SiteName"
        '
        'CredentialTable
        '
        TableGroup1.Name = "tableGroup"
        TableGroup1.ReportItem = Me.CredentialHeader
        TableGroup2.Name = "tableGroup1"
        TableGroup2.ReportItem = Me.CredentialTypeHeader
        TableGroup3.Name = "group2"
        TableGroup3.ReportItem = Me.TextBox4
        Me.CredentialTable.ColumnGroups.Add(TableGroup1)
        Me.CredentialTable.ColumnGroups.Add(TableGroup2)
        Me.CredentialTable.ColumnGroups.Add(TableGroup3)
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.5R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.999999523162842R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.999999046325684R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R)))
        Me.CredentialTable.Body.SetCellContent(0, 0, Me.Credential)
        Me.CredentialTable.Body.SetCellContent(0, 1, Me.CredentialType)
        Me.CredentialTable.Body.SetCellContent(0, 2, Me.CredentialValid)
        Me.CredentialTable.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonListCredentialTableFilter(ReportItem.DataObject,'Site')"))
        Me.CredentialTable.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.PersonID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonListCredentialTableFilter(ReportItem.DataObject,'Person')"))
        Me.CredentialTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Credential, Me.CredentialType, Me.CredentialValid, Me.CredentialHeader, Me.CredentialTypeHeader, Me.TextBox4})
        Me.CredentialTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(1.100000023841858R))
        Me.CredentialTable.Name = "CredentialTable"
        TableGroup4.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup4.Name = "detailTableGroup"
        Me.CredentialTable.RowGroups.Add(TableGroup4)
        Me.CredentialTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.5R), Telerik.Reporting.Drawing.Unit.Cm(1.1999999284744263R))
        Me.CredentialTable.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialTable.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        '
        'Credential
        '
        Me.Credential.CanGrow = True
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.Credential.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.Credential.Name = "Credential"
        Me.Credential.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.500000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.Credential.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.Credential.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dotted
        Me.Credential.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Credential.StyleName = "Data"
        Me.Credential.Value = "= My.CredentialNumber(Fields.Number)"
        '
        'CredentialType
        '
        Me.CredentialType.CanGrow = True
        Me.CredentialType.Name = "CredentialType"
        Me.CredentialType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.000000953674316R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.CredentialType.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.CredentialType.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Dotted
        Me.CredentialType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialType.StyleName = "Data"
        Me.CredentialType.Value = "= My.CredentialType(Fields.Type)"
        '
        'CredentialValid
        '
        Me.CredentialValid.CanGrow = True
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsTemporary", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule3.Style.Visible = False
        Me.CredentialValid.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.CredentialValid.Name = "CredentialValid"
        Me.CredentialValid.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.999999046325684R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999642372131R))
        Me.CredentialValid.Style.Font.Name = "Arial"
        Me.CredentialValid.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialValid.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialValid.StyleName = "Data"
        Me.CredentialValid.Value = "= Fields.ValidFrom + ' - ' + Fields.ValidTo"
        '
        'EmptyHolder
        '
        Me.EmptyHolder.CanGrow = True
        Me.EmptyHolder.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.299999952316284R))
        Me.EmptyHolder.Name = "EmptyHolder"
        Me.EmptyHolder.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(10.0R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyHolder.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.EmptyHolder.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EmptyHolder.Style.Visible = False
        Me.EmptyHolder.StyleName = "Data"
        Me.EmptyHolder.Value = ""
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0.0R)
        Me.ReportHeader.Name = "ReportHeader"
        Me.ReportHeader.Style.Visible = False
        '
        'PageHeaderSection
        '
        Me.PageHeaderSection.Height = Telerik.Reporting.Drawing.Unit.Cm(2.8000001907348633R)
        Me.PageHeaderSection.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.PersonNameHeader, Me.PersonTypeHeader, Me.SiteHeader, Me.ReportImage, Me.CustomPersonIDHeader})
        Me.PageHeaderSection.Name = "PageHeaderSection"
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
        Me.ReportTitle.Value = "= My.Localize(""PeopleInformationReport"")"
        '
        'PersonNameHeader
        '
        Me.PersonNameHeader.CanGrow = True
        Me.PersonNameHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R))
        Me.PersonNameHeader.Name = "PersonNameHeader"
        Me.PersonNameHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonNameHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonNameHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonNameHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonNameHeader.StyleName = "Caption"
        Me.PersonNameHeader.Value = "= My.Localize(""PersonName"")"
        '
        'PersonTypeHeader
        '
        Me.PersonTypeHeader.CanGrow = True
        Me.PersonTypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R))
        Me.PersonTypeHeader.Name = "PersonTypeHeader"
        Me.PersonTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonTypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.PersonTypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.PersonTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Left
        Me.PersonTypeHeader.StyleName = "Caption"
        Me.PersonTypeHeader.Value = "= My.Localize(""PersonType"")"
        '
        'SiteHeader
        '
        Me.SiteHeader.CanGrow = True
        Me.SiteHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12.0R), Telerik.Reporting.Drawing.Unit.Cm(2.200000047683716R))
        Me.SiteHeader.Name = "SiteHeader"
        Me.SiteHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SiteHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.SiteHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.SiteHeader.StyleName = "Caption"
        Me.SiteHeader.Value = "= My.Localize(""Site"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'CustomPersonIDHeader
        '
        Me.CustomPersonIDHeader.CanGrow = True
        Me.CustomPersonIDHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(2.2R))
        Me.CustomPersonIDHeader.Name = "CustomPersonIDHeader"
        Me.CustomPersonIDHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.CustomPersonIDHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CustomPersonIDHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CustomPersonIDHeader.Style.Visible = False
        Me.CustomPersonIDHeader.StyleName = "Caption"
        Me.CustomPersonIDHeader.Value = ""
        '
        'CustomPersonID
        '
        Me.CustomPersonID.CanGrow = True
        Me.CustomPersonID.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(15.0R), Telerik.Reporting.Drawing.Unit.Cm(0.4R))
        Me.CustomPersonID.Name = "CustomPersonID"
        Me.CustomPersonID.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6R))
        Me.CustomPersonID.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CustomPersonID.Style.Visible = False
        Me.CustomPersonID.StyleName = "Data"
        Me.CustomPersonID.Value = "=Fields.CustomID"
        '
        'group1
        '
        group1.GroupFooter = Me.GroupFooterSection
        group1.GroupHeader = Me.GroupHeaderSection
        group1.Name = "group"
        '
        'PeopleList
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeaderSection, Me.GroupFooterSection, Me.PageFooter, Me.ReportHeader, Me.PersonDetailSection, Me.PageHeaderSection})
        Me.Name = "PeopleList"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.Transparent
        styleRule1.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        styleRule1.Style.Font.Bold = True
        styleRule1.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        styleRule2.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {styleRule1, styleRule2})
        Me.UnitOfMeasure = Telerik.Reporting.Drawing.UnitType.Cm
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region
    Public Property Credentials As DataTable
    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub PersonDetailSection_ItemDataBinding(sender As Object, e As EventArgs) Handles PersonDetailSection.ItemDataBinding
        Dim processingReportItem As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If processingReportItem Is Nothing Then
            Return
        End If
        If Credentials Is Nothing Then Return
        Dim PersonID As Guid = CType(processingReportItem.DataObject.RawData.Row("PersonID"), Guid)
        CredentialTable.DataSource = Credentials.Select($"PersonID = '{PersonID}'")
    End Sub
End Class
