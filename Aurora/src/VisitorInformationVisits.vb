''' <summary>
''' Lists one person's visits. Rows are kept only where PersonID, converted to text, equals the
''' PersonID parameter.
''' </summary>
Public Class VisitorInformationVisits
    Inherits Telerik.Reporting.Report
    ''' <summary>
    ''' Each visit gets a 2 cm band. The times, status and comment are on the top line, and the
    ''' attendee and type captions and the subreport are below them. KeepTogether is False, so a
    ''' band may split across pages.
    ''' </summary>
    Friend WithEvents Detail As Telerik.Reporting.DetailSection
    ''' <summary>
    ''' Stored values are UTC and are converted for display.
    ''' </summary>
    Friend WithEvents ArrivalTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Uses the same UTC conversion as ArrivalTime, applied to Fields.Departure.
    ''' </summary>
    Friend WithEvents DepartureTime As Telerik.Reporting.TextBox
    ''' <summary>
    ''' The group has no grouping expression, so these captions print once, above all filtered rows.
    ''' </summary>
    Friend WithEvents GroupHeader As Telerik.Reporting.GroupHeaderSection
    ''' <summary>
    ''' Hidden and zero height; it only fills the group's footer slot.
    ''' </summary>
    Friend WithEvents GroupFooter As Telerik.Reporting.GroupFooterSection
    Friend WithEvents VisitsHeader As Telerik.Reporting.TextBox
    Friend WithEvents CommentHeader As Telerik.Reporting.TextBox
    Friend WithEvents StatusHeader As Telerik.Reporting.TextBox
    Friend WithEvents DepartureTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents ArrivalTimeHeader As Telerik.Reporting.TextBox
    Friend WithEvents AttendeesHeader As Telerik.Reporting.TextBox
    Friend WithEvents Comment As Telerik.Reporting.TextBox
    Friend WithEvents Status As Telerik.Reporting.TextBox
    ''' <summary>
    ''' Starts with an empty report source; this class never assigns the document it shows.
    ''' </summary>
    Friend WithEvents SubReportVisitedPeople As Telerik.Reporting.SubReport
    Friend WithEvents TypeHeader As Telerik.Reporting.TextBox

    ''' <summary>
    ''' The PersonID parameter has no default, so callers must supply it as text to match the CStr
    ''' filter.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub InitializeComponent()
        Dim visitedPeopleReportSource As Telerik.Reporting.InstanceReportSource = New Telerik.Reporting.InstanceReportSource()
        Dim visitsGroup As Telerik.Reporting.Group = New Telerik.Reporting.Group()
        Dim personIdParameter As Telerik.Reporting.ReportParameter = New Telerik.Reporting.ReportParameter()
        Dim dataStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Dim captionStyleRule As Telerik.Reporting.Drawing.StyleRule = New Telerik.Reporting.Drawing.StyleRule()
        Me.GroupFooter = New Telerik.Reporting.GroupFooterSection()
        Me.GroupHeader = New Telerik.Reporting.GroupHeaderSection()
        Me.VisitsHeader = New Telerik.Reporting.TextBox()
        Me.CommentHeader = New Telerik.Reporting.TextBox()
        Me.StatusHeader = New Telerik.Reporting.TextBox()
        Me.DepartureTimeHeader = New Telerik.Reporting.TextBox()
        Me.ArrivalTimeHeader = New Telerik.Reporting.TextBox()
        Me.Detail = New Telerik.Reporting.DetailSection()
        Me.ArrivalTime = New Telerik.Reporting.TextBox()
        Me.DepartureTime = New Telerik.Reporting.TextBox()
        Me.AttendeesHeader = New Telerik.Reporting.TextBox()
        Me.Comment = New Telerik.Reporting.TextBox()
        Me.Status = New Telerik.Reporting.TextBox()
        Me.SubReportVisitedPeople = New Telerik.Reporting.SubReport()
        Me.TypeHeader = New Telerik.Reporting.TextBox()
        CType(Me, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        'GroupFooter
        '
        Me.GroupFooter.Height = Telerik.Reporting.Drawing.Unit.Cm(0R)
        Me.GroupFooter.Name = "GroupFooter"
        Me.GroupFooter.Style.Visible = False
        '
        'GroupHeader
        '
        Me.GroupHeader.Height = Telerik.Reporting.Drawing.Unit.Cm(1.600000023841858R)
        Me.GroupHeader.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.VisitsHeader, Me.CommentHeader, Me.StatusHeader, Me.DepartureTimeHeader, Me.ArrivalTimeHeader})
        Me.GroupHeader.Name = "GroupHeader"
        Me.GroupHeader.PrintOnEveryPage = False
        Me.GroupHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.GroupHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        '
        'VisitsHeader
        '
        Me.VisitsHeader.CanGrow = True
        Me.VisitsHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.VisitsHeader.Name = "VisitsHeader"
        Me.VisitsHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(18.99989891052246R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.VisitsHeader.Style.BackgroundColor = System.Drawing.Color.White
        Me.VisitsHeader.Style.BorderStyle.Default = Telerik.Reporting.Drawing.BorderType.Solid
        Me.VisitsHeader.Style.Color = System.Drawing.Color.Navy
        Me.VisitsHeader.Style.Font.Bold = True
        Me.VisitsHeader.Style.Font.Name = "Arial"
        Me.VisitsHeader.Style.Font.Size = Telerik.Reporting.Drawing.Unit.Point(12R)
        Me.VisitsHeader.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.VisitsHeader.StyleName = ""
        Me.VisitsHeader.Value = ""
        '
        'CommentHeader
        '
        Me.CommentHeader.CanGrow = True
        Me.CommentHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12R), Telerik.Reporting.Drawing.Unit.Cm(1R))
        Me.CommentHeader.Name = "CommentHeader"
        Me.CommentHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.CommentHeader.StyleName = "Caption"
        Me.CommentHeader.Value = "= My.Localize(""Comment"")"
        '
        'StatusHeader
        '
        Me.StatusHeader.CanGrow = True
        Me.StatusHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(1R))
        Me.StatusHeader.Name = "StatusHeader"
        Me.StatusHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.StatusHeader.StyleName = "Caption"
        Me.StatusHeader.Value = "= My.Localize(""Status"")"
        '
        'DepartureTimeHeader
        '
        Me.DepartureTimeHeader.CanGrow = True
        Me.DepartureTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(1R))
        Me.DepartureTimeHeader.Name = "DepartureTimeHeader"
        Me.DepartureTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DepartureTimeHeader.StyleName = "Caption"
        Me.DepartureTimeHeader.Value = "= My.Localize(""DepartureTime"")"
        '
        'ArrivalTimeHeader
        '
        Me.ArrivalTimeHeader.CanGrow = True
        Me.ArrivalTimeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(1R))
        Me.ArrivalTimeHeader.Name = "ArrivalTimeHeader"
        Me.ArrivalTimeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ArrivalTimeHeader.StyleName = "Caption"
        Me.ArrivalTimeHeader.Value = "= My.Localize(""ArrivalTime"")"
        '
        'Detail
        '
        Me.Detail.Height = Telerik.Reporting.Drawing.Unit.Cm(2R)
        Me.Detail.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.ArrivalTime, Me.DepartureTime, Me.AttendeesHeader, Me.Comment, Me.Status, Me.SubReportVisitedPeople, Me.TypeHeader})
        Me.Detail.KeepTogether = False
        Me.Detail.Name = "Detail"
        '
        'ArrivalTime
        '
        Me.ArrivalTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(0.00010012308484874666R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.ArrivalTime.Name = "ArrivalTime"
        Me.ArrivalTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.ArrivalTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.ArrivalTime.Value = "=My.ConvertDateFromUTCDate(Fields.Arrival)"
        '
        'DepartureTime
        '
        Me.DepartureTime.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.DepartureTime.Name = "DepartureTime"
        Me.DepartureTime.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(4.5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.DepartureTime.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.DepartureTime.Value = "=My.ConvertDateFromUTCDate(Fields.Departure)"
        '
        'AttendeesHeader
        '
        Me.AttendeesHeader.CanGrow = True
        Me.AttendeesHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(0.75R))
        Me.AttendeesHeader.Name = "AttendeesHeader"
        Me.AttendeesHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.AttendeesHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AttendeesHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AttendeesHeader.Style.BorderColor.Left = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AttendeesHeader.Style.BorderColor.Right = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AttendeesHeader.Style.BorderColor.Top = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.AttendeesHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.AttendeesHeader.StyleName = "Caption"
        Me.AttendeesHeader.Value = "= My.Localize(""Attendees"")"
        '
        'Comment
        '
        Me.Comment.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(12R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Comment.Name = "Comment"
        Me.Comment.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(7R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Comment.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Comment.Value = "=Fields.Comment"
        '
        'Status
        '
        Me.Status.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(9R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.Status.Name = "Status"
        Me.Status.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(3R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.Status.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.Status.Value = "= My.VisitStatus(Fields.Status)"
        '
        'SubReportVisitedPeople
        '
        Me.SubReportVisitedPeople.KeepTogether = False
        Me.SubReportVisitedPeople.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(2R), Telerik.Reporting.Drawing.Unit.Cm(1.399999976158142R))
        Me.SubReportVisitedPeople.Name = "SubReportVisitedPeople"
        visitedPeopleReportSource.ReportDocument = Nothing
        Me.SubReportVisitedPeople.ReportSource = visitedPeopleReportSource
        Me.SubReportVisitedPeople.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(14R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.SubReportVisitedPeople.Style.Font.Strikeout = False
        '
        'TypeHeader
        '
        Me.TypeHeader.CanGrow = True
        Me.TypeHeader.Location = New Telerik.Reporting.Drawing.PointU(Telerik.Reporting.Drawing.Unit.Cm(11R), Telerik.Reporting.Drawing.Unit.Cm(0.75R))
        Me.TypeHeader.Name = "TypeHeader"
        Me.TypeHeader.Size = New Telerik.Reporting.Drawing.SizeU(Telerik.Reporting.Drawing.Unit.Cm(5R), Telerik.Reporting.Drawing.Unit.Cm(0.6000000238418579R))
        Me.TypeHeader.Style.BorderColor.Bottom = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderColor.Default = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderColor.Left = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderColor.Right = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderColor.Top = System.Drawing.Color.FromArgb(51, 153, 255)
        Me.TypeHeader.Style.BorderStyle.Bottom = Telerik.Reporting.Drawing.BorderType.Double
        Me.TypeHeader.StyleName = "Caption"
        Me.TypeHeader.Value = "= My.Localize(""Type"")"
        '
        'VisitorInformationVisits
        '
        Me.Filters.Add(New Telerik.Reporting.Filter("= CStr(Fields.PersonID)", Telerik.Reporting.FilterOperator.Equal, "=Parameters.PersonID.Value"))
        visitsGroup.GroupFooter = Me.GroupFooter
        visitsGroup.GroupHeader = Me.GroupHeader
        visitsGroup.Name = "group"
        Me.Groups.AddRange(New Telerik.Reporting.Group() {visitsGroup})
        Me.Items.AddRange(New Telerik.Reporting.ReportItemBase() {Me.GroupHeader, Me.GroupFooter, Me.Detail})
        Me.Name = "VisitorInformationVisits"
        Me.PageSettings.Landscape = False
        Me.PageSettings.Margins = New Telerik.Reporting.Drawing.MarginsU(Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R), Telerik.Reporting.Drawing.Unit.Cm(0R))
        Me.PageSettings.PaperKind = System.Drawing.Printing.PaperKind.Letter
        personIdParameter.Name = "PersonID"
        Me.ReportParameters.Add(personIdParameter)
        Me.Style.BackgroundColor = System.Drawing.Color.White
        dataStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Data")})
        dataStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        captionStyleRule.Selectors.AddRange(New Telerik.Reporting.Drawing.ISelector() {New Telerik.Reporting.Drawing.StyleSelector("Caption")})
        captionStyleRule.Style.Font.Bold = True
        captionStyleRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Middle
        Me.StyleSheet.AddRange(New Telerik.Reporting.Drawing.StyleRule() {dataStyleRule, captionStyleRule})
        Me.Width = Telerik.Reporting.Drawing.Unit.Cm(19R)
        CType(Me, System.ComponentModel.ISupportInitialize).EndInit()
    End Sub
End Class
