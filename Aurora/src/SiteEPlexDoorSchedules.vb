''' <summary>
''' Builds a Telerik report that prints, for each door group row in its data source, the group name
''' as a heading and then a table with three columns: schedule, on mode and passage mode. The
''' schedule rows come from a second DataTable, which is kept in a private field and set through a
''' public property. The Detail section's data-binding handler filters that table by the current
''' group's ID and binds the matching rows to the inner table.
''' </summary>
Public Class SiteEPlexDoorSchedules
    Inherits Telerik.Reporting.Report
    Friend WithEvents labelsGroup As Telerik.Reporting.Group
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    Friend WithEvents ReportHeader As Telerik.Reporting.ReportHeaderSection
    Friend WithEvents ReportTitle As Telerik.Reporting.TextBox
    Friend WithEvents TitleLine1 As Telerik.Reporting.Shape
    Friend WithEvents TitleLine2 As Telerik.Reporting.Shape
    Friend WithEvents OptionalFieldsHeader As Telerik.Reporting.TextBox
    Friend WithEvents DoorGroupScheduleTable As Telerik.Reporting.Table
    Friend WithEvents TextBox4 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox5 As Telerik.Reporting.TextBox
    Friend WithEvents ScheduleName As Telerik.Reporting.TextBox
    Friend WithEvents TextBox8 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox1 As Telerik.Reporting.TextBox
    Friend WithEvents TextBox2 As Telerik.Reporting.TextBox
    Private _DoorGroupSchedulesDT As DataTable
    Private Sub InitializeComponent()
        Dim TableGroup1 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup2 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup3 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim TableGroup4 As Telerik.Reporting.TableGroup = New Telerik.Reporting.TableGroup()
        Dim FormattingRule1 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule2 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim FormattingRule3 As Telerik.Reporting.Drawing.FormattingRule = New Telerik.Reporting.Drawing.FormattingRule()
        Dim StyleRule1 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule2 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim StyleRule3 As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.TextBox8 = New Telerik.Reporting.TextBox()
        Me.TextBox1 = New Telerik.Reporting.TextBox()
        Me.TextBox2 = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.OptionalFieldsHeader = New Telerik.Reporting.TextBox()
        Me.DoorGroupScheduleTable = New Telerik.Reporting.Table()
        Me.TextBox4 = New Telerik.Reporting.TextBox()
        Me.TextBox5 = New Telerik.Reporting.TextBox()
        Me.ScheduleName = New Telerik.Reporting.TextBox()
        Me.ReportHeader = New Telerik.Reporting.ReportHeaderSection()
        Me.ReportTitle = New Telerik.Reporting.TextBox()
        Me.TitleLine1 = New Telerik.Reporting.Shape()
        Me.TitleLine2 = New Telerik.Reporting.Shape()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'TextBox8
        '
        Me.TextBox8.Name = "TextBox8"
        Me.TextBox8.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.3333330154418945R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.TextBox8.Style.Color = System.Drawing.Color.Navy
        Me.TextBox8.Style.Font.Bold = True
        Me.TextBox8.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox8.Value = "= My.Localize(""Schedule"")"
        '
        'TextBox1
        '
        Me.TextBox1.Name = "TextBox1"
        Me.TextBox1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.3333330154418945R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.TextBox1.Style.Color = System.Drawing.Color.Navy
        Me.TextBox1.Style.Font.Bold = True
        Me.TextBox1.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox1.Value = "= My.Localize(""OnMode"")"
        '
        'TextBox2
        '
        Me.TextBox2.Name = "TextBox2"
        Me.TextBox2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.3333330154418945R), Telerik.Reporting.Drawing.Unit.Cm(0.5500001311302185R))
        Me.TextBox2.Style.Color = System.Drawing.Color.Navy
        Me.TextBox2.Style.Font.Bold = True
        Me.TextBox2.Style.LineColor = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.TextBox2.Value = "= My.Localize(""PassageMode"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2.700000047683716R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.OptionalFieldsHeader, Me.DoorGroupScheduleTable})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'OptionalFieldsHeader
        '
        Me.OptionalFieldsHeader.CanGrow = True
        Me.OptionalFieldsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.5999999046325684R))
        Me.OptionalFieldsHeader.Multiline = False
        Me.OptionalFieldsHeader.Name = "OptionalFieldsHeader"
        Me.OptionalFieldsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.OptionalFieldsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.OptionalFieldsHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(CType(CType(51, Byte), Integer), CType(CType(153, Byte), Integer), CType(CType(255, Byte), Integer))
        Me.OptionalFieldsHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Solid
        Me.OptionalFieldsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.None
        Me.OptionalFieldsHeader.Style.Color = System.Drawing.Color.Navy
        Me.OptionalFieldsHeader.Style.Font.Bold = True
        Me.OptionalFieldsHeader.Style.Font.Name = "Arial"
        Me.OptionalFieldsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(16.0R)
        Me.OptionalFieldsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.OptionalFieldsHeader.Value = "=Fields.DG_Name"
        '
        'DoorGroupScheduleTable
        '
        Me.DoorGroupScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.333332538604736R)))
        Me.DoorGroupScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.333332538604736R)))
        Me.DoorGroupScheduleTable.Body.Columns.Add(New Telerik.Reporting.TableBodyColumn(Telerik.Reporting.Drawing.Unit.Cm(6.333334445953369R)))
        Me.DoorGroupScheduleTable.Body.Rows.Add(New Telerik.Reporting.TableBodyRow(Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R)))
        Me.DoorGroupScheduleTable.Body.SetCellContent(0, 1, Me.TextBox4)
        Me.DoorGroupScheduleTable.Body.SetCellContent(0, 2, Me.TextBox5)
        Me.DoorGroupScheduleTable.Body.SetCellContent(0, 0, Me.ScheduleName)
        TableGroup1.Name = "tableGroup"
        TableGroup1.ReportItem = Me.TextBox8
        TableGroup2.Name = "tableGroup1"
        TableGroup2.ReportItem = Me.TextBox1
        TableGroup3.Name = "tableGroup2"
        TableGroup3.ReportItem = Me.TextBox2
        Me.DoorGroupScheduleTable.ColumnGroups.Add(TableGroup1)
        Me.DoorGroupScheduleTable.ColumnGroups.Add(TableGroup2)
        Me.DoorGroupScheduleTable.ColumnGroups.Add(TableGroup3)
        Me.DoorGroupScheduleTable.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.TextBox4, Me.TextBox5, Me.ScheduleName, Me.TextBox8, Me.TextBox1, Me.TextBox2})
        Me.DoorGroupScheduleTable.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.4000003337860107R))
        Me.DoorGroupScheduleTable.Name = "DoorGroupScheduleTable"
        TableGroup4.Groupings.Add(New Telerik.Reporting.Grouping(Nothing))
        TableGroup4.Name = "detailTableGroup"
        Me.DoorGroupScheduleTable.RowGroups.Add(TableGroup4)
        Me.DoorGroupScheduleTable.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(19.0R), Telerik.Reporting.Drawing.Unit.Cm(1.1000001430511475R))
        '
        'TextBox4
        '
        Me.TextBox4.Name = "TextBox4"
        Me.TextBox4.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.3333330154418945R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.TextBox4.Value = "= My.EPlexTimeZoneModeType(Fields.TimeZoneOnMode)"
        '
        'TextBox5
        '
        Me.TextBox5.Name = "TextBox5"
        Me.TextBox5.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.333333969116211R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.TextBox5.Value = "=My.PassageModeType(Fields.PassageMode)"
        '
        'ScheduleName
        '
        Me.ScheduleName.CanGrow = True
        FormattingRule1.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e" &
                "-2401-2401-2401-2401846e966e"))
        FormattingRule1.StopIfTrue = True
        FormattingRule1.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        FormattingRule2.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e" &
                "-0000-0000-0000-0000846e966e"))
        FormattingRule2.StopIfTrue = True
        FormattingRule2.Style.Color = System.Drawing.Color.FromArgb(CType(CType(249, Byte), Integer), CType(CType(1, Byte), Integer), CType(CType(1, Byte), Integer))
        FormattingRule2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule2.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        FormattingRule3.Filters.Add(New Telerik.Reporting.Filter("=CStr(Fields.TimeZone_ID)", Telerik.Reporting.FilterOperator.Equal, "846e966e" &
                "-2400-2400-2400-2400846e966e"))
        FormattingRule3.StopIfTrue = True
        FormattingRule3.Style.Color = System.Drawing.Color.FromArgb(CType(CType(140, Byte), Integer), CType(CType(181, Byte), Integer), CType(CType(116, Byte), Integer))
        FormattingRule3.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(10.0R)
        FormattingRule3.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ScheduleName.ConditionalFormatting.AddRange(New Telerik.Reporting.Drawing.FormattingRule() {FormattingRule1, FormattingRule2, FormattingRule3})
        Me.ScheduleName.Name = "ScheduleName"
        Me.ScheduleName.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(6.3333330154418945R), Telerik.Reporting.Drawing.Unit.Cm(0.550000011920929R))
        Me.ScheduleName.Style.Color = System.Drawing.Color.FromArgb(CType(CType(136, Byte), Integer), CType(CType(183, Byte), Integer), CType(CType(224, Byte), Integer))
        Me.ScheduleName.StyleName = "Data"
        Me.ScheduleName.Value = "=My.NotAssigned(Fields.TZ_Name)"
        '
        'ReportHeader
        '
        Me.ReportHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(2.0R)
        Me.ReportHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ReportTitle, Me.TitleLine1, Me.TitleLine2})
        Me.ReportHeader.Name = "ReportHeader"
        '
        'ReportTitle
        '
        Me.ReportTitle.CanGrow = True
        Me.ReportTitle.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000834465027R))
        Me.ReportTitle.Multiline = False
        Me.ReportTitle.Name = "ReportTitle"
        Me.ReportTitle.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.99989891052246R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ReportTitle.Style.Color = System.Drawing.Color.Navy
        Me.ReportTitle.Style.Font.Bold = True
        Me.ReportTitle.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        Me.ReportTitle.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ReportTitle.StyleName = ""
        Me.ReportTitle.Value = "= My.Localize(""EPlexDoorGroupSchedules"")"
        '
        'TitleLine1
        '
        Me.TitleLine1.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.2000000476837158R))
        Me.TitleLine1.Name = "TitleLine1"
        Me.TitleLine1.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine1.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.99989891052246R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine1.Style.Color = System.Drawing.SystemColors.Highlight
        '
        'TitleLine2
        '
        Me.TitleLine2.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(1.3600001335144043R))
        Me.TitleLine2.Name = "TitleLine2"
        Me.TitleLine2.ShapeType = New Telerik.Reporting.Drawing.Shapes.LineShape(Telerik.Reporting.Drawing.Shapes.LineDirection.EW)
        Me.TitleLine2.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.99989891052246R), Telerik.Reporting.Drawing.Unit.Cm(0.12999999523162842R))
        Me.TitleLine2.Style.Color = System.Drawing.SystemColors.Highlight
        Me.TitleLine2.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(14.0R)
        '
        'SiteEPlexDoorSchedules
        '
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.Detail, Me.ReportHeader})
        Me.Name = "SiteDoorSchedules"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R), Telerik.Reporting.Drawing.Unit.Cm(0.0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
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
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19.0R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

    ''' <summary>
    ''' Assign before rendering. Rows are filtered by DoorGroup_ID for each door group.
    ''' </summary>
    Public Property DoorGroupSchedulesDT As DataTable
        Get
            Return _DoorGroupSchedulesDT
        End Get
        Set(value As DataTable)
            _DoorGroupSchedulesDT = value
        End Set
    End Property

    ''' <summary>
    ''' InitializeComponent creates every section, the inner table and its event wiring, so it must
    ''' run before the binding handler can set DoorGroupScheduleTable.DataSource.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub detail_ItemDataBinding(sender As Object, e As EventArgs) Handles Detail.ItemDataBinding
        ' The sender is the processing section that holds the current door group row. Anything
        ' else is skipped.
        Dim box = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If box Is Nothing Then
            Return
        End If

        ' A DBNull or non-Guid value in ID makes the cast throw during rendering.
        Dim DoorGroupID As Guid
        ' ID must hold a Guid, which is matched against DoorGroup_ID below.
        DoorGroupID = CType(box.DataObject.RawData.Row("ID"), Guid)
        ' Select with a Nothing sort returns a DataRow array; when no rows match it is empty, and
        ' the table prints only its header row.
        If DoorGroupSchedulesDT IsNot Nothing Then
            ' Runs once per door group, so the table shows only that group's schedule rows. If no
            ' table was assigned, DataSource is left as it was.
            DoorGroupScheduleTable.DataSource = DoorGroupSchedulesDT.Select(String.Format("DoorGroup_ID = '{0}'", DoorGroupID), Nothing)
        End If
    End Sub

End Class
