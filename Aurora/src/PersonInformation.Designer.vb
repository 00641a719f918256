Partial Class PersonInformation
    Inherits Telerik.Reporting.Report

    'Required by the Telerik Reporting Designer
    Private Sub InitializeComponent()
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup5 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup6 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup7 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup8 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup9 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup10 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup11 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim TableGroup12 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup13 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup14 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup15 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup16 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup17 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup19 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup20 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup21 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup22 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup23 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup24 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup18 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(PersonInformation))
        Dim Group1 As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Me.EmptyColumn3 = New Telerik.Reporting.TextBox()
        Me.EmptyColumn1 = New Telerik.Reporting.TextBox()
        Me.GroupAccessHeader = New Telerik.Reporting.TextBox()
        Me.EmptyColumn2 = New Telerik.Reporting.TextBox()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.PageFooter = New Telerik.Reporting.PageFooterSection()
        Me.ReportTime = New Telerik.Reporting.TextBox()
        Me.PageNumber = New Telerik.Reporting.TextBox()
        Me.AuroraVersion = New Telerik.Reporting.TextBox()
        Me.PersonDetails = New Telerik.Reporting.DetailSection()
        Me.PersonName = New Telerik.Reporting.TextBox()
        Me.PersonType = New Telerik.Reporting.TextBox()
        Me.PersonExtendedEntry = New Telerik.Reporting.CheckBox()
        Me.PersonActive = New Telerik.Reporting.CheckBox()
        Me.PersonPicture = New Telerik.Reporting.PictureBox()
        Me.CredentialTable = New Telerik.Reporting.Table()
        Me.CredentialNumber = New Telerik.Reporting.TextBox()
        Me.CredentialType = New Telerik.Reporting.TextBox()
        Me.CredentialDescription = New Telerik.Reporting.TextBox()
        Me.CredentialTypeHeader = New Telerik.Reporting.TextBox()
        Me.CredentailDescriptionHeader = New Telerik.Reporting.TextBox()
        Me.CredentialSiteName = New Telerik.Reporting.TextBox()
        Me.CredentialValid = New Telerik.Reporting.TextBox()
        Me.CredentialLimited = New Telerik.Reporting.TextBox()
        Me.GroupTable = New Telerik.Reporting.Table()
        Me.GroupName = New Telerik.Reporting.TextBox()
        Me.EmptyColumn4 = New Telerik.Reporting.TextBox()
        Me.EmptyRow1 = New Telerik.Reporting.TextBox()
        Me.EmptyRow2 = New Telerik.Reporting.TextBox()
        Me.EmptyRow3 = New Telerik.Reporting.TextBox()
        Me.EmptyRow4 = New Telerik.Reporting.TextBox()
        Me.EmptyRow5 = New Telerik.Reporting.TextBox()
        Me.EmptySpace2 = New Telerik.Reporting.TextBox()
        Me.EmptySpace1 = New Telerik.Reporting.TextBox()
        Me.CredentialsHeader = New Telerik.Reporting.TextBox()
        Me.OptionalFieldTable = New Telerik.Reporting.Table()
        Me.OptionalFieldName = New Telerik.Reporting.TextBox()
        Me.OptionalFieldValue = New Telerik.Reporting.TextBox()
        Me.OptionalFieldSite = New Telerik.Reporting.TextBox()
        Me.OptionalFieldsHeader = New Telerik.Reporting.TextBox()
        Me.Comment = New Telerik.Reporting.TextBox()
        Me.CommentHeader = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.PageHeader = New Telerik.Reporting.PageHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.ReportImage = New Telerik.Reporting.PictureBox()
        Me.CustomPersonID = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'EmptyColumn3
        '
        Me.EmptyColumn3.Name = "EmptyColumn3"
        Me.EmptyColumn3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902232170105R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EmptyColumn3.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.EmptyColumn3.Style.BorderColor.Default = System.Drawing.Color.BlanchedAlmond
        Me.EmptyColumn3.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn3.Style.Color = System.Drawing.Color.Black
        Me.EmptyColumn3.Style.Font.Bold = True
        Me.EmptyColumn3.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn3.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.EmptyColumn3.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptyColumn3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.EmptyColumn3.Style.Visible = False
        Me.EmptyColumn3.StyleName = ""
        '
        'EmptyColumn1
        '
        Me.EmptyColumn1.Name = "EmptyColumn1"
        Me.EmptyColumn1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902232170105R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyColumn1.Style.Font.Bold = True
        Me.EmptyColumn1.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn1.Style.Visible = False
        Me.EmptyColumn1.StyleName = ""
        '
        'GroupAccessHeader
        '
        Me.GroupAccessHeader.Name = "GroupAccessHeader"
        Me.GroupAccessHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupAccessHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupAccessHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.GroupAccessHeader.Style.Color = System.Drawing.Color.Navy
        Me.GroupAccessHeader.Style.Font.Bold = True
        Me.GroupAccessHeader.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.GroupAccessHeader.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupAccessHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupAccessHeader.Value = "= My.Localize(""GroupAccess"")"
        '
        'EmptyColumn2
        '
        Me.EmptyColumn2.Name = "EmptyColumn2"
        Me.EmptyColumn2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyColumn2.Style.BorderColor.Bottom = System.Drawing.Color.Black
        Me.EmptyColumn2.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn2.Style.BorderStyle.Left = Telerik.Reporting.Drawing.BorderType.Solid
        Me.EmptyColumn2.Style.Font.Bold = True
        Me.EmptyColumn2.Style.LineColor = System.Drawing.Color.Empty
        Me.EmptyColumn2.Style.Visible = False
        Me.EmptyColumn2.StyleName = ""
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
        Me.ReportTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.ReportTime.Name = "ReportTime"
        Me.ReportTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.ReportTime.Style.Font.Name = "Arial"
        Me.ReportTime.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.ReportTime.StyleName = "PageInfo"
        Me.ReportTime.Value = "=NOW()"
        '
        'PageNumber
        '
        Me.PageNumber.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.PageNumber.Name = "PageNumber"
        Me.PageNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PageNumber.Style.Font.Name = "Arial"
        Me.PageNumber.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PageNumber.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.PageNumber.StyleName = "PageInfo"
        Me.PageNumber.Value = "=My.ReportPages(PageNumber, PageCount)"
        '
        'AuroraVersion
        '
        Me.AuroraVersion.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.10000000149011612R))
        Me.AuroraVersion.Name = "AuroraVersion"
        Me.AuroraVersion.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.AuroraVersion.Style.Font.Name = "Arial"
        Me.AuroraVersion.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.AuroraVersion.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.AuroraVersion.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.AuroraVersion.StyleName = ""
        Me.AuroraVersion.Value = "= My.AuroraVersion()"
        '
        'PersonDetails
        '
        Me.PersonDetails.Height = Telerik.Reporting.Drawing.Unit.Cm(12.108894348144531R)
        Me.PersonDetails.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.PersonName, Me.PersonType, Me.PersonExtendedEntry, Me.PersonActive, Me.PersonPicture, Me.CredentialTable, Me.CredentialsHeader, Me.OptionalFieldTable, Me.OptionalFieldsHeader, Me.Comment, Me.CommentHeader, Me.CustomPersonID})
        Me.PersonDetails.Name = "PersonDetails"
        Me.PersonDetails.PageBreak = Telerik.Reporting.PageBreak.After
        Me.PersonDetails.Style.BackgroundColor = System.Drawing.Color.Transparent
        '
        'PersonName
        '
        Me.PersonName.Action = Nothing
        Me.PersonName.CanGrow = True
        Me.PersonName.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonName.Name = "PersonName"
        Me.PersonName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(13R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.PersonName.Style.Color = System.Drawing.Color.Navy
        Me.PersonName.Style.Font.Bold = True
        Me.PersonName.Style.Font.Name = "Arial"
        Me.PersonName.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.PersonName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonName.StyleName = ""
        Me.PersonName.Value = "=Fields.PersonName"
        '
        'PersonType
        '
        Me.PersonType.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(1.4R))
        Me.PersonType.Name = "PersonType"
        Me.PersonType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonType.Style.Color = System.Drawing.Color.Black
        Me.PersonType.Style.Font.Bold = True
        Me.PersonType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonType.Value = "=My.Localize(Fields.PersonType)"
        '
        'PersonExtendedEntry
        '
        Me.PersonExtendedEntry.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(2.8R))
        Me.PersonExtendedEntry.Name = "PersonExtendedEntry"
        Me.PersonExtendedEntry.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonExtendedEntry.Style.Color = System.Drawing.Color.Black
        Me.PersonExtendedEntry.Style.Font.Bold = True
        Me.PersonExtendedEntry.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonExtendedEntry.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonExtendedEntry.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonExtendedEntry.Text = "= My.Localize(""ExtendedEntry"")"
        Me.PersonExtendedEntry.Value = "= Fields.Accessibility"
        '
        'PersonActive
        '
        Me.PersonActive.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(2.1R))
        Me.PersonActive.Name = "PersonActive"
        Me.PersonActive.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonActive.Style.Color = System.Drawing.Color.Black
        Me.PersonActive.Style.Font.Bold = True
        Me.PersonActive.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.PersonActive.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.PersonActive.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.PersonActive.Text = "= My.Localize(""Active"")"
        Me.PersonActive.Value = "= Fields.IsActive"
        '
        'PersonPicture
        '
        Me.PersonPicture.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.PersonPicture.MimeType = ""
        Me.PersonPicture.Name = "PersonPicture"
        Me.PersonPicture.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(6R))
        Me.PersonPicture.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.PersonPicture.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.PersonPicture.Value = "= IsNull(Fields.Contents, My.DefaultImage())"
        '
        'CredentialTable
        '
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.727859973907471R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.6855074167251587R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(4.434981822967529R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(2.1870689392089844R)))
        Me.CredentialTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.964582920074463R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.5093435049057007R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R)))
        Me.CredentialTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R)))
        Me.CredentialTable.Body.SetCellContent(0, 0, Me.CredentialNumber)
        Me.CredentialTable.Body.SetCellContent(0, 2, Me.CredentialType)
        Me.CredentialTable.Body.SetCellContent(0, 4, Me.CredentialDescription)
        Me.CredentialTable.Body.SetCellContent(0, 1, Me.CredentialTypeHeader)
        Me.CredentialTable.Body.SetCellContent(0, 3, Me.CredentailDescriptionHeader)
        Me.CredentialTable.Body.SetCellContent(1, 0, Me.CredentialSiteName, 1, 2)
        Me.CredentialTable.Body.SetCellContent(1, 2, Me.CredentialValid, 1, 2)
        Me.CredentialTable.Body.SetCellContent(1, 4, Me.CredentialLimited)
        Me.CredentialTable.Body.SetCellContent(2, 0, Me.GroupTable, 1, 5)
        Me.CredentialTable.Body.SetCellContent(3, 0, Me.EmptyRow1)
        Me.CredentialTable.Body.SetCellContent(3, 1, Me.EmptyRow2)
        Me.CredentialTable.Body.SetCellContent(3, 2, Me.EmptyRow3)
        Me.CredentialTable.Body.SetCellContent(3, 3, Me.EmptyRow4)
        Me.CredentialTable.Body.SetCellContent(3, 4, Me.EmptyRow5)
        TableGroup1.Name = "tableGroup3"
        TableGroup2.Name = "group"
        TableGroup3.Name = "tableGroup4"
        TableGroup4.Name = "group1"
        TableGroup5.Name = "tableGroup5"
        Me.CredentialTable.ColumnGroups.Add(TableGroup1)
        Me.CredentialTable.ColumnGroups.Add(TableGroup2)
        Me.CredentialTable.ColumnGroups.Add(TableGroup3)
        Me.CredentialTable.ColumnGroups.Add(TableGroup4)
        Me.CredentialTable.ColumnGroups.Add(TableGroup5)
        Me.CredentialTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.CredentialNumber, Me.CredentialType, Me.CredentialDescription, Me.CredentialTypeHeader, Me.CredentailDescriptionHeader, Me.CredentialSiteName, Me.CredentialValid, Me.CredentialLimited, Me.GroupTable, Me.EmptyRow1, Me.EmptyRow2, Me.EmptyRow3, Me.EmptyRow4, Me.EmptyRow5, Me.EmptySpace2, Me.EmptySpace1})
        Me.CredentialTable.KeepTogether = False
        Me.CredentialTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0001000221527647227R), Telerik.Reporting.Drawing.Unit.Cm(9.449999809265137R))
        Me.CredentialTable.Name = "CredentialTable"
        TableGroup6.Name = "group2"
        TableGroup7.Name = "group3"
        TableGroup8.Name = "group4"
        TableGroup9.ChildGroups.Add(TableGroup6)
        TableGroup9.ChildGroups.Add(TableGroup7)
        TableGroup9.ChildGroups.Add(TableGroup8)
        TableGroup9.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup9.Name = "detailTableGroup1"
        TableGroup11.Name = "group11"
        TableGroup10.ChildGroups.Add(TableGroup11)
        TableGroup10.Name = "group10"
        Me.CredentialTable.RowGroups.Add(TableGroup9)
        Me.CredentialTable.RowGroups.Add(TableGroup10)
        Me.CredentialTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(2.6588943004608154R))
        '
        'CredentialNumber
        '
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsActive", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        Me.CredentialNumber.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1})
        Me.CredentialNumber.Name = "CredentialNumber"
        Me.CredentialNumber.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.727859973907471R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialNumber.Style.Font.Bold = True
        Me.CredentialNumber.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialNumber.Value = "= My.CredentialNumber(Fields.CredentialNumber)"
        '
        'CredentialType
        '
        Me.CredentialType.Name = "CredentialType"
        Me.CredentialType.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.434981346130371R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialType.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialType.Value = "= My.CredentialType(Fields.CredentialType)"
        '
        'CredentialDescription
        '
        Me.CredentialDescription.Name = "CredentialDescription"
        Me.CredentialDescription.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.964582443237305R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialDescription.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialDescription.Value = "=Fields.CredentialDescription"
        '
        'CredentialTypeHeader
        '
        Me.CredentialTypeHeader.Name = "CredentialTypeHeader"
        Me.CredentialTypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.6855072975158691R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentialTypeHeader.Style.Font.Bold = True
        Me.CredentialTypeHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CredentialTypeHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialTypeHeader.StyleName = ""
        Me.CredentialTypeHeader.Value = "= My.Localize(""Type"") + "": """
        '
        'CredentailDescriptionHeader
        '
        Me.CredentailDescriptionHeader.Name = "CredentailDescriptionHeader"
        Me.CredentailDescriptionHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.1870687007904053R), Telerik.Reporting.Drawing.Unit.Cm(0.5495507121086121R))
        Me.CredentailDescriptionHeader.Style.Font.Bold = True
        Me.CredentailDescriptionHeader.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.CredentailDescriptionHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentailDescriptionHeader.StyleName = ""
        Me.CredentailDescriptionHeader.Value = "= My.Localize(""Description"") + "": """
        '
        'CredentialSiteName
        '
        Me.CredentialSiteName.Name = "CredentialSiteName"
        Me.CredentialSiteName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.41336727142334R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435049057007R))
        Me.CredentialSiteName.Style.Font.Bold = True
        Me.CredentialSiteName.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.CredentialSiteName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialSiteName.StyleName = ""
        Me.CredentialSiteName.Value = "=Fields.SiteName"
        '
        'CredentialValid
        '
        Me.CredentialValid.CanGrow = True
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsTemporary", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule2.Style.Visible = False
        Me.CredentialValid.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule2})
        Me.CredentialValid.Name = "CredentialValid"
        Me.CredentialValid.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.6220502853393555R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435049057007R))
        Me.CredentialValid.Style.Font.Name = "Arial"
        Me.CredentialValid.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialValid.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialValid.StyleName = "Data"
        Me.CredentialValid.Value = "= My.CredentialValid(Fields.ValidFrom,Fields.ValidTo)"
        '
        'CredentialLimited
        '
        Me.CredentialLimited.CanGrow = True
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=Fields.IsTemporary", Telerik.Reporting.FilterOperator.Equal, "=False"))
        FormattingRule3.Style.Visible = False
        Me.CredentialLimited.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule3})
        Me.CredentialLimited.Name = "CredentialLimited"
        Me.CredentialLimited.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.964582443237305R), Telerik.Reporting.Drawing.Unit.Cm(0.5093435049057007R))
        Me.CredentialLimited.Style.Font.Name = "Arial"
        Me.CredentialLimited.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        Me.CredentialLimited.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialLimited.StyleName = "Data"
        Me.CredentialLimited.Value = "= My.CredentialLimited(Fields.LimitedUses,Fields.OriginalLimitedUses)"
        '
        'GroupTable
        '
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(1.491902232170105R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(14.694169044494629R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(2.4278271198272705R)))
        Me.GroupTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(0.3861023485660553R)))
        Me.GroupTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Inch(0.23622047901153564R)))
        Me.GroupTable.Body.SetCellContent(0, 1, Me.GroupName, 1, 3)
        Me.GroupTable.Body.SetCellContent(0, 0, Me.EmptyColumn4)
        TableGroup12.Name = "group9"
        TableGroup13.ChildGroups.Add(TableGroup12)
        TableGroup13.Name = "group8"
        TableGroup13.ReportItem = Me.EmptyColumn3
        TableGroup14.ChildGroups.Add(TableGroup13)
        TableGroup14.Name = "group7"
        TableGroup14.ReportItem = Me.EmptyColumn1
        TableGroup15.Name = "group5"
        TableGroup16.Name = "tableGroup7"
        TableGroup17.Name = "tableGroup8"
        TableGroup19.ChildGroups.Add(TableGroup15)
        TableGroup19.ChildGroups.Add(TableGroup16)
        TableGroup19.ChildGroups.Add(TableGroup17)
        TableGroup19.Name = "group6"
        TableGroup19.ReportItem = Me.GroupAccessHeader
        TableGroup20.ChildGroups.Add(TableGroup19)
        TableGroup20.Name = "tableGroup6"
        TableGroup20.ReportItem = Me.EmptyColumn2
        Me.GroupTable.ColumnGroups.Add(TableGroup14)
        Me.GroupTable.ColumnGroups.Add(TableGroup20)
        Me.GroupTable.Filters.Add(New Telerik.Reporting.Filter("=Cstr(Fields.SiteID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonInformationGroupTableFilter(ReportItem.DataObject,'Site')"))
        Me.GroupTable.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.CredentialID)", Telerik.Reporting.FilterOperator.Equal, "=My.PersonInformationGroupTableFilter(ReportItem.DataObject,'Credential')"))
        Me.GroupTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupName, Me.EmptyColumn4, Me.EmptyColumn1, Me.EmptyColumn3, Me.EmptyColumn2, Me.GroupAccessHeader})
        Me.GroupTable.Name = "GroupTable"
        TableGroup21.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup21.Name = "detailTableGroup2"
        Me.GroupTable.RowGroups.Add(TableGroup21)
        Me.GroupTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Inch(0.5511811375617981R))
        '
        'GroupName
        '
        Me.GroupName.Name = "GroupName"
        Me.GroupName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(17.508098602294922R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.GroupName.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.GroupName.Value = "= Fields.GroupName"
        '
        'EmptyColumn4
        '
        Me.EmptyColumn4.Name = "EmptyColumn4"
        Me.EmptyColumn4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.491902232170105R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.EmptyColumn4.Style.Padding.Left = Telerik.Reporting.Drawing.Unit.Cm(0.5R)
        Me.EmptyColumn4.Style.Visible = False
        Me.EmptyColumn4.StyleName = ""
        '
        'EmptyRow1
        '
        Me.EmptyRow1.Name = "EmptyRow1"
        Me.EmptyRow1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.727859973907471R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyRow1.Style.Visible = False
        Me.EmptyRow1.StyleName = ""
        '
        'EmptyRow2
        '
        Me.EmptyRow2.Name = "EmptyRow2"
        Me.EmptyRow2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.6855072975158691R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyRow2.Style.Visible = False
        Me.EmptyRow2.StyleName = ""
        '
        'EmptyRow3
        '
        Me.EmptyRow3.Name = "EmptyRow3"
        Me.EmptyRow3.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.434981346130371R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyRow3.Style.Visible = False
        Me.EmptyRow3.StyleName = ""
        '
        'EmptyRow4
        '
        Me.EmptyRow4.Name = "EmptyRow4"
        Me.EmptyRow4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(2.1870687007904053R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyRow4.Style.Visible = False
        Me.EmptyRow4.StyleName = ""
        '
        'EmptyRow5
        '
        Me.EmptyRow5.Name = "EmptyRow5"
        Me.EmptyRow5.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5.964582443237305R), Telerik.Reporting.Drawing.Unit.Cm(0.20000000298023224R))
        Me.EmptyRow5.Style.Visible = False
        Me.EmptyRow5.StyleName = ""
        '
        'EmptySpace2
        '
        Me.EmptySpace2.Name = "EmptySpace2"
        Me.EmptySpace2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.417917013168335R), Telerik.Reporting.Drawing.Unit.Cm(0.4708332419395447R))
        Me.EmptySpace2.Style.Font.Bold = True
        Me.EmptySpace2.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptySpace2.Style.Visible = False
        Me.EmptySpace2.StyleName = ""
        '
        'EmptySpace1
        '
        Me.EmptySpace1.Name = "EmptySpace1"
        Me.EmptySpace1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(1.550208330154419R), Telerik.Reporting.Drawing.Unit.Cm(0.4708332419395447R))
        Me.EmptySpace1.Style.Font.Bold = True
        Me.EmptySpace1.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Right
        Me.EmptySpace1.Style.Visible = False
        Me.EmptySpace1.StyleName = ""
        '
        'CredentialsHeader
        '
        Me.CredentialsHeader.CanGrow = True
        Me.CredentialsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(8.799999237060547R))
        Me.CredentialsHeader.Multiline = False
        Me.CredentialsHeader.Name = "CredentialsHeader"
        Me.CredentialsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CredentialsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.CredentialsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.CredentialsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.CredentialsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.CredentialsHeader.Style.Color = System.Drawing.Color.Navy
        Me.CredentialsHeader.Style.Font.Bold = True
        Me.CredentialsHeader.Style.Font.Name = "Arial"
        Me.CredentialsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.CredentialsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CredentialsHeader.StyleName = ""
        Me.CredentialsHeader.Value = "= My.Localize(""Credentials"")"
        '
        'OptionalFieldTable
        '
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(5.999999523162842R)))
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.999999523162842R)))
        Me.OptionalFieldTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6R)))
        Me.OptionalFieldTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R)))
        Me.OptionalFieldTable.Body.SetCellContent(0, 0, Me.OptionalFieldName)
        Me.OptionalFieldTable.Body.SetCellContent(0, 1, Me.OptionalFieldValue)
        Me.OptionalFieldTable.Body.SetCellContent(0, 2, Me.OptionalFieldSite)
        TableGroup22.Name = "tableGroup"
        TableGroup23.Name = "tableGroup1"
        TableGroup24.Name = "tableGroup2"
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup22)
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup23)
        Me.OptionalFieldTable.ColumnGroups.Add(TableGroup24)
        Me.OptionalFieldTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalFieldName, Me.OptionalFieldValue, Me.OptionalFieldSite})
        Me.OptionalFieldTable.KeepTogether = False
        Me.OptionalFieldTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(7.650000095367432R))
        Me.OptionalFieldTable.Name = "OptionalFieldTable"
        TableGroup18.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup18.Name = "detailTableGroup"
        Me.OptionalFieldTable.RowGroups.Add(TableGroup18)
        Me.OptionalFieldTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        '
        'OptionalFieldName
        '
        Me.OptionalFieldName.Name = "OptionalFieldName"
        Me.OptionalFieldName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldName.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldName.Value = "=Fields.Name" & Global.Microsoft.VisualBasic.ChrW(9)
        '
        'OptionalFieldValue
        '
        Me.OptionalFieldValue.Name = "OptionalFieldValue"
        Me.OptionalFieldValue.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldValue.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldValue.Value = "=Fields.Value"
        '
        'OptionalFieldSite
        '
        Me.OptionalFieldSite.Name = "OptionalFieldSite"
        Me.OptionalFieldSite.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.000000476837158R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldSite.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldSite.Value = "=Fields.SiteName"
        '
        'OptionalFieldsHeader
        '
        Me.OptionalFieldsHeader.CanGrow = True
        Me.OptionalFieldsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(7R))
        Me.OptionalFieldsHeader.Multiline = False
        Me.OptionalFieldsHeader.Name = "OptionalFieldsHeader"
        Me.OptionalFieldsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.OptionalFieldsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.OptionalFieldsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.OptionalFieldsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.OptionalFieldsHeader.Style.Color = System.Drawing.Color.Navy
        Me.OptionalFieldsHeader.Style.Font.Bold = True
        Me.OptionalFieldsHeader.Style.Font.Name = "Arial"
        Me.OptionalFieldsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12.0R)
        Me.OptionalFieldsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldsHeader.StyleName = ""
        Me.OptionalFieldsHeader.Value = "= My.Localize(""OptionalFields"")"
        '
        'Comment
        '
        Me.Comment.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.4999003410339355R), Telerik.Reporting.Drawing.Unit.Cm(4.800000190734863R))
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.500100135803223R), Telerik.Reporting.Drawing.Unit.Cm(1.8000003099441528R))
        Me.Comment.Style.Color = System.Drawing.Color.Black
        Me.Comment.Style.Font.Bold = False
        Me.Comment.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
        Me.Comment.Value = "= My.PersonComment(Fields.Comment)"
        '
        'CommentHeader
        '
        Me.CommentHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.4999003410339355R), Telerik.Reporting.Drawing.Unit.Cm(4.199800491333008R))
        Me.CommentHeader.Name = "CommentHeader"
        Me.CommentHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CommentHeader.Style.Color = System.Drawing.Color.Black
        Me.CommentHeader.Style.Font.Bold = True
        Me.CommentHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CommentHeader.Value = "=My.Localize(""Comments"")"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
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
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.4000000059604645R))
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(16R), Telerik.Reporting.Drawing.Unit.Cm(0.8999000191688538R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Name = "Arial"
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(20.0R)
        Me.ReportTitle.Style.TextAlign = Telerik.Reporting.Drawing.HorizontalAlign.Center
        Me.ReportTitle.Style.Visible = True
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""PeopleInformationReport"")"
        '
        'ReportImage
        '
        Me.ReportImage.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0.3968749940395355R))
        Me.ReportImage.MimeType = "image/png"
        Me.ReportImage.Name = "ReportImage"
        Me.ReportImage.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Pixel(113.37826538085938R), Telerik.Reporting.Drawing.Unit.Pixel(34.0157470703125R))
        Me.ReportImage.Sizing = Telerik.Reporting.Drawing.ImageSizeMode.Stretch
        Me.ReportImage.Style.BackgroundImage.Repeat = Telerik.Reporting.Drawing.BackgroundRepeat.Repeat
        Me.ReportImage.Value = CType(resources.GetObject("ReportImage.Value"), Object)
        '
        'CustomPersonID
        '
        Me.CustomPersonID.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(6.5R), Telerik.Reporting.Drawing.Unit.Cm(3.5R))
        Me.CustomPersonID.Name = "CustomPersonID"
        Me.CustomPersonID.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(12.5R), Telerik.Reporting.Drawing.Unit.Cm(0.5R))
        Me.CustomPersonID.Style.Color = System.Drawing.Color.Black
        Me.CustomPersonID.Style.Font.Bold = True
        Me.CustomPersonID.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.CustomPersonID.Style.Visible = True
        Me.CustomPersonID.Value = "= My.CustomPersonIDValue(Fields.CustomID)"
        '
        'Group1
        '
        Group1.GroupFooter = Me.GroupFooter
        Group1.GroupHeader = Me.GroupHeader
        Group1.Name = "labelsGroup"
        '
        'PersonInformation
        '
        Me.Groups.AddRange(New Telerik.Reporting.Group() {Group1})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.PageFooter, Me.ReportHeader, Me.PersonDetails, Me.PageHeader})
        Me.Name = "PersonInformation"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(1.3200000524520874R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R), Telerik.Reporting.Drawing.Unit.Cm(1.2699999809265137R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        Me.Style.BackgroundColor = System.Drawing.Color.Transparent
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents PageFooter As Telerik.Reporting.PageFooterSection
    Friend WithEvents ReportTime As Telerik.Reporting.TextBox
    Friend WithEvents PageNumber As Telerik.Reporting.TextBox
    Friend WithEvents PersonDetails As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents PageHeader As Telerik.Reporting.PageHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents PersonName As Telerik.Reporting.TextBox
    Friend WithEvents PersonType As Telerik.Reporting.TextBox
    Friend WithEvents PersonExtendedEntry As Telerik.Reporting.CheckBox
    Friend WithEvents PersonActive As Telerik.Reporting.CheckBox
    Friend WithEvents PersonPicture As Telerik.Reporting.PictureBox
    Friend WithEvents AuroraVersion As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldTable As Telerik.Reporting.Table
    Friend WithEvents OptionalFieldName As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldValue As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldSite As Telerik.Reporting.TextBox
    Friend WithEvents OptionalFieldsHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTable As Telerik.Reporting.Table
    Friend WithEvents CredentialNumber As Telerik.Reporting.TextBox
    Friend WithEvents CredentialType As Telerik.Reporting.TextBox
    Friend WithEvents CredentialDescription As Telerik.Reporting.TextBox
    Friend WithEvents CredentialTypeHeader As Telerik.Reporting.TextBox
    Friend WithEvents CredentailDescriptionHeader As Telerik.Reporting.TextBox
    Friend WithEvents EmptySpace1 As Telerik.Reporting.TextBox
    Friend WithEvents EmptySpace2 As Telerik.Reporting.TextBox
    Friend WithEvents GroupTable As Telerik.Reporting.Table
    Friend WithEvents CredentialsHeader As Telerik.Reporting.TextBox
    Friend WithEvents GroupName As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn4 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn3 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn1 As Telerik.Reporting.TextBox
    Friend WithEvents GroupAccessHeader As Telerik.Reporting.TextBox
    Friend WithEvents EmptyColumn2 As Telerik.Reporting.TextBox
    Friend WithEvents CredentialSiteName As Telerik.Reporting.TextBox
    Friend WithEvents CredentialValid As Telerik.Reporting.TextBox
    Friend WithEvents CredentialLimited As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow1 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow2 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow3 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow4 As Telerik.Reporting.TextBox
    Friend WithEvents EmptyRow5 As Telerik.Reporting.TextBox
    Friend WithEvents Comment As Telerik.Reporting.TextBox
    Friend WithEvents CommentHeader As Telerik.Reporting.TextBox
    Friend WithEvents ReportImage As Telerik.Reporting.PictureBox
    Friend WithEvents CustomPersonID As Telerik.Reporting.TextBox
End Class
