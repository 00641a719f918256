' Builds a single report and shows it in the page's embedded report previewer. Each constructor
' overload stands for one report. Most of them get their data from a CreateReport call, create the
' report document, bind named tables to it and to its subreports, and adjust layout and visibility
' from the caller's options. Subreports are linked through InstanceReportSource parameters whose
' expressions are evaluated for each row of the parent. When a data call returns Nothing the
' constructor exits early and SetReport is never reached, so the previewer stays empty. Two
' private helpers add group headers and detail columns at run time for the reader access report.
Imports Valvivio.ResourceTools
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Telerik.Reporting.Drawing.Unit
Imports System.Threading

''' <summary>
''' The many constructors differ only in parameter types and order, and Visual Basic picks one by
''' matching the caller's arguments. Any new or changed signature must stay distinct from all the
''' others, for example (DataTable, String) and (String, DataTable), or (List(Of Guid), Integer) and
''' (Integer, List(Of Guid)). Otherwise overload resolution becomes ambiguous, or a caller silently
''' reaches a different report.
''' </summary>
Public Class ReportViewerPage

#Region "Constructors"
    ''' <summary>
    ''' Focus is given here and not in a constructor because the previewer is only in the visual
    ''' tree once the page has loaded. Keyboard navigation and print shortcuts then reach the viewer
    ''' without a click.
    ''' </summary>
    Private Sub ReportViewerPage_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ReportPreviewer.Focus()
    End Sub

    ''' <summary>
    ''' Report viewer constructor
    ''' </summary>
    ''' <param name="siteIDs">siteIDs</param>
    ''' <param name="personIDs">personIDs</param>
    ''' <param name="fromDate">fromDate</param>
    ''' <param name="toDate">toDate</param>
    ''' <param name="direction">direction</param>
    ''' <param name="includeReportSettings">includeReportSettings</param>
    ''' <param name="printSeparatePages">printSeparatePages</param>
    ' In Out Report
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal personIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date, ByVal direction As Integer, ByVal includeReportSettings As Boolean, ByVal printSeparatePages As Boolean, ByVal includePersonType As Boolean, ByVal commonOptionalFieldIDs As List(Of Guid), ByVal reportSettings As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.PeopleInOut(siteIDs, personIDs, fromDate, toDate, direction, includePersonType, commonOptionalFieldIDs)
        ' A Nothing table means the query produced no usable result. Leaving here skips SetReport,
        ' so the page opens with an empty previewer rather than a report without data.
        If dt Is Nothing Then Exit Sub
        Dim report As New PeopleInOutAll
        report.DataSource = dt
        If Not includePersonType Then
            ' A zero height collapses the person-type box so the detail band does not keep an
            ' empty gap for it. Its visibility is also set further down from the same flag.
            report.PersonTypeTextBox.Height = Cm(0)
        End If
        ' The two optional-field boxes follow the number of common fields: a count of 0 collapses
        ' both, a count of 1 collapses only the second, and a count of 2 or more leaves both at
        ' their designed size. For example, one selected field keeps OptionalField1TextBox and
        ' hides OptionalField2TextBox.
        If commonOptionalFieldIDs.Count = 0 Then
            report.OptionalField1TextBox.Height = Cm(0)
            report.OptionalField2TextBox.Height = Cm(0)
        End If

        If commonOptionalFieldIDs.Count = 1 Then
            report.OptionalField2TextBox.Height = Cm(0)
        End If



        ' Only when both the person type and every optional field are left out is the detail band
        ' shrunk to 0.5 cm. A mix of options keeps the designer height.
        If Not includePersonType AndAlso commonOptionalFieldIDs.Count = 0 Then
            report.Detail.Height = Cm(0.5)
        End If
        ' The settings text appears only in the report footer, so the footer is shown exactly when
        ' the caller asks for settings. The text is written into the footer only in that case.
        If (includeReportSettings) Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False

        End If
        ' Visibility follows the same flag that collapsed the height above, so a hidden box also
        ' takes no vertical space.
        If (includePersonType) Then
            report.PersonTypeTextBox.Visible = True
        Else
            report.PersonTypeTextBox.Visible = False

        End If


        ' With separate pages, each detail band gets a page break before and after it. Without
        ' them, breaks are switched off and the next line changes the first group as well.
        If printSeparatePages Then
            report.Detail.PageBreak = PageBreak.BeforeAndAfter
        Else
            report.Detail.PageBreak = PageBreak.None
            ' The first grouping of the report's first group is removed only in the
            ' single-document layout. This relies on the designer defining at least one group with
            ' at least one grouping.
            report.Groups.FirstOrDefault().Groupings.RemoveAt(0)
        End If
        SetReport(report)

    End Sub
    ''' <summary>
    ''' Report viewer constructor
    ''' </summary>
    ''' <param name="siteIDs">siteIDs</param>
    ''' <param name="peopleIDs">peopleIDs</param>
    ''' <param name="readerIDs">readerIDs</param>
    ''' <param name="fromDate">fromDate</param>
    ''' <param name="toDate">toDate</param>
    ''' <param name="includeReportSettings">Include report settings</param>
    ''' <param name="reportSettings">Report settings</param>
    ' cumulative hours Report
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal peopleIDs As List(Of Guid), ByVal readerIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.CumulativeHours(siteIDs, peopleIDs, readerIDs, fromDate, toDate)
        ' Same early exit as the other overloads: no data set, no report.
        If ds Is Nothing Then Exit Sub

        Dim report As New CumulativeHours
        Dim daysReport As New CumulativeHoursDays
        Dim dayDetailsReport As New CumulativeHoursDayDetails
        Dim totalsReport As New CumulativeHoursTotals

        ' Each of the four documents is bound to its own table of the one data set, looked up by
        ' name. The table names must match those that CumulativeHours creates. The chain is
        ' person, then days for that person, then details for each day; totals per person hang off
        ' the top report.
        report.DataSource = ds.Tables("Person")
        daysReport.DataSource = ds.Tables("DayTotals")
        dayDetailsReport.DataSource = ds.Tables("DayDetails")
        totalsReport.DataSource = ds.Tables("Totals")

        report.SubReportDays.ReportSource = New InstanceReportSource() With {.ReportDocument = daysReport}
        ' For each person row the parent evaluates CStr(Fields.PersonID) and passes it as the
        ' PersonID parameter of the days subreport. The Guid is turned into a string so that it
        ' can be compared with a string parameter. A person row with PersonID g shows only the day
        ' rows that carry g.
        report.SubReportDays.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))

        daysReport.SubReportDayDetails.ReportSource = New InstanceReportSource() With {.ReportDocument = dayDetailsReport}

        ' The day-details level gets two keys from the current day row: the person identifier as a
        ' string, and CurrentDate passed unconverted. Details are therefore narrowed to one person
        ' on one date.
        daysReport.SubReportDayDetails.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
        daysReport.SubReportDayDetails.ReportSource.Parameters.Add(New Parameter("CurrentDate", "= Fields.CurrentDate"))

        report.SubReportTotals.ReportSource = New InstanceReportSource() With {.ReportDocument = totalsReport}
        ' The totals subreport receives the person's name as well as the identifier, so the name
        ' comes from the parent row rather than from the totals table.
        report.SubReportTotals.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
        report.SubReportTotals.ReportSource.Parameters.Add(New Parameter("PersonName", "= Fields.PersonName"))

        If (includeReportSettings) Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False

        End If
        SetReport(report)

    End Sub
    ''' <summary>
    ''' Report viewer constructor
    ''' </summary>
    ''' <param name="personIDs">personIDs</param>
    ' deleted people report
    Public Sub New(ByVal personIDs As List(Of Guid))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.DeletedPeople(personIDs)

        ' Deleted people are listed from the People table. Their credentials come from a second
        ' table of the same data set, handed to a report property instead of a subreport.
        If ds Is Nothing Then Exit Sub

        Dim report As New DeletedPeople
        report.DataSource = ds.Tables("People")
        report.Credentials = ds.Tables("Credentials")
        SetReport(report)
    End Sub

    ''' <summary>
    ''' Report viewer constructor
    ''' </summary>
    ''' <param name="reportPeriod">reportPeriod</param>
    ''' <param name="siteIDs">siteIDs</param>
    ' credential active or expired
    Public Sub New(ByVal reportPeriod As Integer, ByVal siteIDs As List(Of Guid))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.CredentialActiveOrExpired(siteIDs, reportPeriod)

        ' An empty result leaves the viewer without a report.
        If dt Is Nothing Then Exit Sub

        Dim report As New CredentialActiveOrExpired
        report.DataSource = dt
        ' The period runs forward from today. With reportPeriod 30, the text reads From, today's
        ' short date, To1, then the short date 30 days later. Both dates use the current culture's
        ' short format.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From"), Now.ToShortDateString, LocalizationExtension.GetResource("To1"), DateAdd(DateInterval.Day, reportPeriod, Now).ToShortDateString)
        SetReport(report)

    End Sub

    ' Credentials unused Since
    Public Sub New(ByVal dt As DataTable, ByVal sites As String, ByVal reportPeriod As Integer)
        ' This overload does not query anything: the caller's table is bound as given, and the
        ' sites text is shown verbatim after a localized label.
        Me.InitializeComponent()

        Dim report As New CredentialUnusedSince
        report.DataSource = dt

        ' Here the period runs backward. With reportPeriod 30, the from-date is 30 days before
        ' today and the to-date is today, the reverse of the window used by the active-or-expired
        ' report.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From"), DateAdd(DateInterval.Day, -reportPeriod, Now).ToShortDateString, LocalizationExtension.GetResource("To1"), Now.ToShortDateString)
        report.ReportSites.Value = LocalizationExtension.GetResource("Sites") & ": " & sites
        SetReport(report)
    End Sub

    ' Door Access Granted Summary
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal reportPeriod As Integer)
        Me.InitializeComponent()

        Dim dt As DataTable = CreateReport.DoorAccessGrantedSummary(siteIDs, reportPeriod)
        If dt Is Nothing Then Exit Sub

        Dim report As New DoorAccessGrantedSummary
        report.DataSource = dt
        ' Same backward window as the unused-since report: reportPeriod days before today up to
        ' today.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From"), DateAdd(DateInterval.Day, -reportPeriod, Now).ToShortDateString, LocalizationExtension.GetResource("To1"), Now.ToShortDateString)
        SetReport(report)

    End Sub
    ''' <summary>
    ''' Report viewer constructor
    ''' </summary>
    ''' <param name="siteIDs">siteIDs</param>
    ''' <param name="showInactiveGroups">showInactiveGroups</param>
    ''' <param name="includeGraph">includeGraph</param>
    ''' <param name="includeReportSettings">includeReportSettings</param>
    ''' <param name="reportSettings">reportSettings</param>
    ' Group Status Report
    Public Sub New(ByVal siteIDs As List(Of Guid), ByVal showInactiveGroups As Boolean, ByVal includeGraph As Boolean, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)

        ' MyBase.New is called explicitly; Visual Basic would otherwise insert the same
        ' parameterless base call, so behaviour matches the other overloads.
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.GroupStatus(siteIDs, showInactiveGroups, includeGraph)
        If ds Is Nothing Then Exit Sub

        Dim report As New GroupStatus
        Dim detailReport As New GroupStatusDetails
        ' Sites drive the main report and groups fill the detail subreport. The SiteID parameter
        ' below passes each site row's identifier as a string, so that site's groups appear under
        ' it.
        report.DataSource = ds.Tables("Sites")
        detailReport.DataSource = ds.Tables("Groups")
        report.SubReportDetails.ReportSource = New InstanceReportSource() With {.ReportDocument = detailReport}

        report.SubReportDetails.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))
        ' The graph is bound to the GroupCount table only when requested. Otherwise it is hidden,
        ' so it never renders without a data source.
        If includeGraph Then
            detailReport.Graph1.DataSource = ds.Tables("GroupCount")
            detailReport.Graph1.Visible = True
        Else
            detailReport.Graph1.Visible = False
        End If

        If (includeReportSettings) Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False
        End If
        SetReport(report)

    End Sub

    ' Holidays Report
    ''' <summary>
    ''' Holidays Report constructor.
    ''' </summary>
    ''' <param name="reportType">reportType</param>
    ''' <param name="reportSite">reportSite</param>
    ''' <param name="holidayIDs">holidayIDs</param>
    ''' <param name="includePastHolidays">includePastHolidays</param>
    ''' <param name="includeNASchedules">includeNASchedules</param>
    Public Sub New(ByVal reportType As Integer, ByVal reportSite As Site, ByVal holidayIDs As List(Of Guid), ByVal includePastHolidays As Boolean, ByVal includeNASchedules As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim legend As String

        ' reportType selects one of three layouts: 0 lists holidays, while 1 and 2 build the
        ' summary chain. Any other value leaves the previewer empty.
        Select Case reportType
            Case 0
                'holidays report
                legend = String.Empty
                ' legend starts as an empty string and is passed into the query. Whatever it holds
                ' after the call becomes the type legend shown on the report.
                Dim dt As DataTable = CreateReport.Holidays(reportSite.ID, includePastHolidays, legend)

                If dt Is Nothing Then Exit Sub

                Dim report As New HolidayListing
                Dim subreport As New HolidayListingDetails
                subreport.DataSource = dt
                ' No parameters are passed to this subreport, so it shows the whole table rather
                ' than rows matched to a parent.
                report.SubReportDetails.ReportSource = New InstanceReportSource() With {.ReportDocument = subreport}
                report.SiteName.Value = reportSite.Name
                report.TypeLegend.Value = legend
                SetReport(report)

            Case 1
                'specific holidays report
                Dim ds As DataSet = CreateReport.HolidayDetails(reportSite.ID, holidayIDs, includePastHolidays, includeNASchedules)

                If ds Is Nothing Then Exit Sub

                Dim report As New HolidaySummary
                Dim detailsReport As New HolidaySummaryDetails
                Dim schedulesReport As New HolidaySummarySchedules
                report.DataSource = ds.Tables("Holiday")
                detailsReport.DataSource = ds.Tables("Doors")
                schedulesReport.DataSource = ds.Tables("Schedules")
                ' The schedules level takes three keys. TimeZoneID and DoorID come from the
                ' current door row, and HolidayID is forwarded from the details report's own
                ' HolidayID parameter. A schedule row is therefore matched to one door, one time
                ' zone and the holiday chosen two levels up.
                detailsReport.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZoneID", "=CStr(Fields.TimeZoneID)"))
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("HolidayID", "=Parameters.HolidayID.Value"))
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("DoorID", "=CStr(Fields.DoorID)"))

                report.SubReportDetails.ReportSource = New InstanceReportSource() With {.ReportDocument = detailsReport}
                ' Each holiday row passes its identifier as a string to the doors subreport, which
                ' starts the chain that the schedules level continues.
                report.SubReportDetails.ReportSource.Parameters.Add(New Parameter("HolidayID", "=CStr(Fields.HolidayID)"))
                report.SiteName.Value = reportSite.Name
                SetReport(report)

            ' This case builds the same chain with the same query as case 1. Any difference in
            ' content comes from the flags the caller passes, such as includeNASchedules.
            Case 2
                'holiday in inactive schedules report
                Dim ds As DataSet = CreateReport.HolidayDetails(reportSite.ID, holidayIDs, includePastHolidays, includeNASchedules)

                If ds Is Nothing Then Exit Sub

                Dim report As New HolidaySummary
                Dim detailsReport As New HolidaySummaryDetails
                Dim schedulesReport As New HolidaySummarySchedules

                report.DataSource = ds.Tables("Holiday")
                detailsReport.DataSource = ds.Tables("Doors")
                schedulesReport.DataSource = ds.Tables("Schedules")
                detailsReport.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZoneID", "=CStr(Fields.TimeZoneID)"))
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("HolidayID", "=Parameters.HolidayID.Value"))
                detailsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("DoorID", "=CStr(Fields.DoorID)"))

                report.SubReportDetails.ReportSource = New InstanceReportSource() With {.ReportDocument = detailsReport}
                report.SubReportDetails.ReportSource.Parameters.Add(New Parameter("HolidayID", "=CStr(Fields.HolidayID)"))
                report.SiteName.Value = reportSite.Name
                SetReport(report)
        End Select

    End Sub

    ''' <summary>
    ''' People Details Report.
    ''' </summary>
    ''' <param name="peopleIDs">peopleIDs</param>
    ''' <param name="noSite">noSite</param>
    ''' <param name="siteID">siteID</param>
    ''' <param name="detailedReport">detailedReport</param>
    ''' <param name="includeOptionalFields">includeOptionalFields</param>
    ''' <param name="includePictures">includePictures</param>
    ' People Information
    Public Sub New(ByVal peopleIDs As List(Of Guid), ByVal noSite As Boolean, ByVal siteID As Guid, ByVal detailedReport As Boolean, ByVal includeOptionalFields As Boolean, ByVal includePictures As Boolean, ByVal includeComments As Boolean)
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        ' Without a ValvivioPrincipal on the thread no role can be checked, so no report is
        ' built at all.
        If principal Is Nothing Then Exit Sub

        ' The detailed path builds a per-person information sheet, and the other branch builds a
        ' compact list.
        If detailedReport Then
            Dim ds As DataSet = CreateReport.PeopleInformation(peopleIDs, noSite, siteID, includeOptionalFields, includePictures)

            If ds Is Nothing Then Exit Sub

            Dim report As New PersonInformation
            report.DataSource = ds.Tables("Person")
            ' Without pictures, the picture is hidden and the text fields move to the left edge,
            ' stacked about 0.7 cm apart from 1.4 cm down. The comment widens to 18 cm to use the
            ' freed space.
            If Not includePictures Then
                report.PersonPicture.Visible = False
                report.PersonName.Location = New PointU(Cm(0), Cm(0.5))
                report.PersonType.Location = New PointU(Cm(1), Cm(1.4))
                report.PersonActive.Location = New PointU(Cm(1), Cm(2.1))
                report.PersonExtendedEntry.Location = New PointU(Cm(1), Cm(2.8))
                report.CustomPersonID.Location = New PointU(Cm(1), Cm(3.5))
                report.CommentHeader.Location = New PointU(Cm(1), Cm(4.2))
                report.Comment.Location = New PointU(Cm(1), Cm(4.8))
                report.Comment.Width = Cm(18)
            End If
            ' The comment heading and comment body are shown or hidden together.
            report.CommentHeader.Visible = includeComments
            report.Comment.Visible = includeComments

            Dim optionalFieldsValuesVisible As Boolean = False

            ' Optional field values need both the View-OptionalFieldValues role and the caller's
            ' request. The header and the table take the same flag, so neither shows alone.
            If principal.IsInRole("View-OptionalFieldValues") AndAlso includeOptionalFields Then
                report.OptionalFields = ds.Tables("OptionalFields")
                optionalFieldsValuesVisible = True
            End If

            report.OptionalFieldsHeader.Visible = optionalFieldsValuesVisible
            report.OptionalFieldTable.Visible = optionalFieldsValuesVisible

            Dim credentialsVisible As Boolean = False
            ' Credentials depend only on the View-Credentials role. Credential groups are added
            ' only when the report is not in no-site mode, because group data belongs to a site.
            If principal.IsInRole("View-Credentials") Then
                report.Credentials = ds.Tables("Credentials")
                If Not noSite Then
                    report.CredentialGroups = ds.Tables("Groups")
                End If
                credentialsVisible = True
            End If
            report.CredentialsHeader.Visible = credentialsVisible
            report.CredentialTable.Visible = credentialsVisible
            SetReport(report)
        Else
            Dim ds As DataSet = CreateReport.PeopleList(peopleIDs, noSite, siteID)

            If ds Is Nothing Then Exit Sub

            Dim report As New PeopleList
            report.DataSource = ds.Tables("People")

            ' When a custom person identifier is enabled, the columns are narrowed to make room
            ' for it. Name takes 0 to 6 cm, type 6 to 10 cm and site 10 to 15 cm, with headers at
            ' 2.2 cm and values at 0.4 cm down. The new column's heading is the configured
            ' identifier name.
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
                report.PersonNameHeader.Size = New SizeU(Cm(6), Cm(0.6))
                report.PersonName.Size = New SizeU(Cm(6), Cm(0.6))

                report.PersonTypeHeader.Size = New SizeU(Cm(4), Cm(0.6))
                report.PersonTypeHeader.Location = New PointU(Cm(6), Cm(2.2))
                report.PersonType.Size = New SizeU(Cm(4), Cm(0.6))
                report.PersonType.Location = New PointU(Cm(6), Cm(0.4))

                report.SiteHeader.Size = New SizeU(Cm(5), Cm(0.6))
                report.SiteHeader.Location = New PointU(Cm(10), Cm(2.2))
                report.SiteName.Size = New SizeU(Cm(5), Cm(0.6))
                report.SiteName.Location = New PointU(Cm(10), Cm(0.4))

                report.CustomPersonIDHeader.Visible = True
                report.CustomPersonID.Visible = True
                report.CustomPersonIDHeader.Value = ApplicationSettings.AppSettings.CustomPersonIdentifier.Name
            End If

            ' The list report receives credentials as a table property regardless of role.
            report.Credentials = ds.Tables("Credentials")
            SetReport(report)
        End If
    End Sub

    ' Visitor Info
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="peopleIDs">peopleIDs</param>
    ''' <param name="detailedReport">Detailed report flag</param>
    ''' <param name="includeCredentials">includeCredentials</param>
    ''' <param name="includeOptionalFields">includeOptionalFields</param>
    ''' <param name="includeVisits">includeVisits</param>
    ''' <param name="includeHistory">includeHistory</param>
    ''' <param name="includePictures">Include picture</param>
    ' Visitor Information
    Public Sub New(ByVal peopleIDs As List(Of Guid), ByVal detailedReport As Boolean, ByVal includeCredentials As Boolean, ByVal includeOptionalFields As Boolean, ByVal includeVisits As Boolean, ByVal includeHistory As Boolean, ByVal includePictures As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If detailedReport Then

            ' One query returns every table the visitor sheet may need; the include flags tell it
            ' which parts to load.
            Dim ds As DataSet = CreateReport.VisitorInformation(peopleIDs, includeCredentials, includeOptionalFields, includeVisits, includeHistory, includePictures)

            If ds Is Nothing Then Exit Sub

            ' Both branches wire the same four optional subreports. They differ only in the main
            ' report class: one layout has a picture, the other does not.
            If includePictures Then
                Dim report As New VisitorInformationWithPicture
                report.DataSource = ds.Tables("Person")

                If includeCredentials Then
                    ' Credentials are shown only if the caller asked for them and the principal
                    ' holds View-Credentials. If the role is missing, the subreport keeps its
                    ' designer source.
                    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") Then
                        Dim credentialReport As New VisitorInformationCredentials
                        credentialReport.DataSource = ds.Tables("Credentials")
                        report.SubReportCredentials.ReportSource = New InstanceReportSource() With {.ReportDocument = credentialReport}
                        report.SubReportCredentials.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                    End If
                End If

                If includeOptionalFields Then
                    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OptionalFieldValues") Then
                        Dim optionalFieldsReport As New VisitorInformationOptionalFields
                        optionalFieldsReport.DataSource = ds.Tables("OptionalFields")
                        report.SubReportOptionalFields.ReportSource = New InstanceReportSource() With {.ReportDocument = optionalFieldsReport}
                        report.SubReportOptionalFields.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                    End If
                End If

                ' Scheduled visits and visit history reuse the same subreport class. Only the
                ' table and the localized heading change, so layout changes to that class affect
                ' both sections.
                If includeVisits Then
                    Dim visitsReport As New VisitorInformationVisits
                    visitsReport.DataSource = ds.Tables("Visits")
                    visitsReport.VisitsHeader.Value = LocalizationExtension.GetResource("ScheduledVisits")
                    ' Each visit row passes its VisitID as a string to a nested report of the
                    ' people visited, bound to VisitPeople here and to HistoryPeople in the
                    ' history block.
                    visitsReport.SubReportVisitedPeople.ReportSource = New InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople() With {.DataSource = ds.Tables("VisitPeople")}}
                    visitsReport.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))

                    report.SubReportVisits.ReportSource = New InstanceReportSource() With {.ReportDocument = visitsReport}
                    report.SubReportVisits.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeHistory Then
                    Dim historyReport As New VisitorInformationVisits
                    historyReport.DataSource = ds.Tables("History")
                    historyReport.VisitsHeader.Value = LocalizationExtension.GetResource("VisitHistory")
                    historyReport.SubReportVisitedPeople.ReportSource = New InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople() With {.DataSource = ds.Tables("HistoryPeople")}}
                    historyReport.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))

                    report.SubReportHistory.ReportSource = New InstanceReportSource() With {.ReportDocument = historyReport}
                    report.SubReportHistory.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                SetReport(report)
            Else
                Dim report As New VisitorInformation
                report.DataSource = ds.Tables("Person")

                If includeCredentials Then
                    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Credentials") Then
                        Dim credentialReport As New VisitorInformationCredentials
                        credentialReport.DataSource = ds.Tables("Credentials")
                        report.SubReportCredentials.ReportSource = New InstanceReportSource() With {.ReportDocument = credentialReport}
                        report.SubReportCredentials.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                    End If
                End If

                If includeOptionalFields Then
                    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-OptionalFieldValues") Then
                        Dim optionalFieldsReport As New VisitorInformationOptionalFields
                        optionalFieldsReport.DataSource = ds.Tables("OptionalFields")
                        report.SubReportOptionalFields.ReportSource = New InstanceReportSource() With {.ReportDocument = optionalFieldsReport}
                        report.SubReportOptionalFields.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                    End If
                End If

                If includeVisits Then
                    Dim visitsReport As New VisitorInformationVisits
                    visitsReport.DataSource = ds.Tables("Visits")
                    visitsReport.VisitsHeader.Value = LocalizationExtension.GetResource("ScheduledVisits")
                    visitsReport.SubReportVisitedPeople.ReportSource = New InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople() With {.DataSource = ds.Tables("VisitPeople")}}
                    visitsReport.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))

                    report.SubReportVisits.ReportSource = New InstanceReportSource() With {.ReportDocument = visitsReport}
                    report.SubReportVisits.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                If includeHistory Then
                    Dim historyReport As New VisitorInformationVisits
                    historyReport.DataSource = ds.Tables("History")
                    historyReport.VisitsHeader.Value = LocalizationExtension.GetResource("VisitHistory")
                    historyReport.SubReportVisitedPeople.ReportSource = New InstanceReportSource() With {.ReportDocument = New VisitorInformationVisitedPeople() With {.DataSource = ds.Tables("HistoryPeople")}}
                    historyReport.SubReportVisitedPeople.ReportSource.Parameters.Add(New Parameter("VisitID", "= CStr(Fields.VisitID)"))

                    report.SubReportHistory.ReportSource = New InstanceReportSource() With {.ReportDocument = historyReport}
                    report.SubReportHistory.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.PersonID)"))
                End If

                SetReport(report)
            End If
        Else
            ' The non-detailed path is a flat visitor list from a single table.
            Dim dt As DataTable = CreateReport.VisitorList(peopleIDs)

            If dt Is Nothing Then Exit Sub

            Dim report As New VisitorList
            report.DataSource = dt
            SetReport(report)
        End If


    End Sub


    ''' <summary>
    ''' Visitors Report constructor.
    ''' </summary>
    ''' <param name="reportType">reportType</param>
    ''' <param name="visitStatus">visitStatus</param>
    ''' <param name="fromDate">fromDate</param>
    ''' <param name="toDate">toDate</param>
    ''' <param name="givenName">givenName</param>
    ''' <param name="surname">surname</param>
    ''' <param name="reportOptionalField">reportOptionalField</param>
    Public Sub New(ByVal reportType As Integer, ByVal visitStatus As Integer, ByVal fromDate As DateTime, ByVal toDate As DateTime, ByVal givenName As String, ByVal surname As String, ByVal reportOptionalField As OptionalField)

        ' This call is required by the designer.
        InitializeComponent()

        ' reportType goes into the query as well as into the Select below, so the table's shape
        ' already matches the layout chosen for that value.
        Dim dt As DataTable = CreateReport.VisitInformation(reportType, visitStatus, fromDate, toDate, givenName, surname, reportOptionalField)

        If dt Is Nothing Then Exit Sub

        ' Values outside 0 to 4 match no case, so no report is set.
        Select Case reportType

            Case 0 'Single Visit

                Dim report As New SingleVisit
                report.DataSource = dt
                SetReport(report)

            Case 1 'Total Visitors by Visit Count

                Dim report As New ReturningVisit
                report.DataSource = dt
                SetReport(report)

            Case 2 'Total Visitors by Month of Visit

                Dim report As New TotalVisitors
                report.DataSource = dt

                ' Cases 2 and 3 share TotalVisitors. Only the localized title tells the monthly
                ' grouping from the weekly one, and the grouping itself comes from the query.
                report.ReportTitle.Value = LocalizationExtension.GetResource("TotalVisitorsByMonth")

                SetReport(report)

            Case 3 'Total Visitors by Week of Visit

                Dim report As New TotalVisitors
                report.DataSource = dt

                report.ReportTitle.Value = LocalizationExtension.GetResource("TotalVisitorsByWeek")

                SetReport(report)

            Case 4 'Visitors List

                Dim report As New VisitorsList
                report.DataSource = dt

                ' With no optional field chosen, the column heading is hidden. Otherwise the
                ' heading shows that field's name.
                If reportOptionalField Is Nothing Then
                    report.OptionalFieldHeader.Visible = False
                Else
                    report.OptionalFieldHeader.Value = reportOptionalField.Name
                    report.OptionalFieldHeader.Visible = True
                End If

                SetReport(report)

        End Select
    End Sub

    ' Reader access
    ''' <summary>
    ''' Reader Access Report. 
    ''' </summary>
    ''' <param name="personID">personID</param>
    ''' <param name="personName">personName</param>
    ''' <param name="isActive">isActive</param>
    ''' <param name="siteIDs">siteIDs</param>
    ''' <param name="includeSchedule">includeSchedule</param>
    Public Sub New(ByVal personID As Guid, ByVal personName As String, ByVal isActive As Boolean, ByVal siteIDs As List(Of Guid), ByVal includeSchedule As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.PersonReaderAccess(personID, siteIDs, includeSchedule)
        ' No data set means no report.
        If ds Is Nothing Then Exit Sub

        Dim report As New PersonReaderAccess
        report.DataSource = ds.Tables("Sites")
        report.Person.Value = personName
        If isActive Then
            report.PersonActive.Value = Utils.GetEnumResource("Active")
        Else
            report.PersonActive.Value = Utils.GetEnumResource("Inactive")
        End If

        ' The chain runs sites, then credentials per site keyed by SiteID, then CYVORIALs rows
        ' keyed by both SiteID and CredentialID. Each level passes its keys as strings, so a
        ' reader row appears only under its own site and credential.
        Dim credentialsReport As New PersonReaderAccessCredentials
        credentialsReport.DataSource = ds.Tables("Credentials")
        report.SubReportCredentials.ReportSource = New InstanceReportSource() With {.ReportDocument = credentialsReport}
        report.SubReportCredentials.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))

        Dim dgalsReport As New PersonReaderAccessCYVORIALs
        dgalsReport.DataSource = ds.Tables("CYVORIALs")
        credentialsReport.SubReportReaders.ReportSource = New InstanceReportSource() With {.ReportDocument = dgalsReport}
        credentialsReport.SubReportReaders.ReportSource.Parameters.Add(New Parameter("SiteID", "= CStr(Fields.SiteID)"))
        credentialsReport.SubReportReaders.ReportSource.Parameters.Add(New Parameter("CredentialID", "= CStr(Fields.CredentialID)"))

        If includeSchedule Then
            Dim schedulesReport As New ReaderAccessSchedules
            schedulesReport.DataSource = ds.Tables("Schedules")
            ' The schedules report is filtered at run time rather than by a designed parameter. It
            ' gains a string parameter TimeZone and a filter that keeps rows whose
            ' CStr(Fields.TimeZoneID) equals it. The parent passes its own row's time zone, so a
            ' row with zone z shows only schedules of z.
            schedulesReport.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.[String], ""))
            schedulesReport.Filters.Add(New Filter("=CStr(Fields.TimeZoneID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
            dgalsReport.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
            dgalsReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZoneID)"))
        End If

        SetReport(report)

    End Sub



    ''' <summary>
    ''' Reader Access Report Constructor
    ''' </summary>
    ''' <param name="siteID">site id</param>
    ''' <param name="siteName">site name</param>
    ''' <param name="readerIDs">reader ids</param>
    ''' <param name="allReadersSelected">all readers selected</param>
    ''' <param name="reportDetails">report details</param>
    ''' <param name="reportGroups">report groups</param>
    ''' <param name="showACU">show ACU</param>
    ''' <param name="includeSchedules">include schedules</param>
    ''' <param name="includeActiveGroups">active groups</param>
    ''' <param name="includePeople">include people</param>
    ''' <param name="includePersonType">include person type</param>
    ''' <param name="sortBySurname">sort by surname</param>
    Public Sub New(ByVal siteID As Guid, ByVal siteName As String, ByVal readerIDs As List(Of Guid), ByVal allReadersSelected As Boolean, ByVal reportDetails As List(Of Enums.ReportColumns), ByVal reportGroups As List(Of Enums.ReportColumns), ByVal showACU As Boolean, ByVal includeSchedules As Boolean, ByVal includeActiveGroups As Boolean, ByVal includePeople As Boolean, ByVal includePersonType As Boolean, ByVal sortBySurname As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.ReaderAccess(siteID, siteName, readerIDs, allReadersSelected, includeSchedules, includeActiveGroups, includePeople, includePersonType, sortBySurname, False)
        If ds Is Nothing Then Exit Sub

        Dim report As New ReaderAccess
        ' CYVORIALs rows are the main report's detail rows. The helpers below add their groups and
        ' columns.
        report.DataSource = ds.Tables("CYVORIALs")
        If includeSchedules Then

            Dim schedulesReport As New ReaderAccessSchedules
            schedulesReport.DataSource = ds.Tables("Schedules")
            schedulesReport.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.[String], ""))
            ' This filter compares TimeZone_ID rather than TimeZoneID: the column name must match
            ' the Schedules table that ReaderAccess returns, and must be the same on both the
            ' filter and the passed parameter.
            schedulesReport.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
            report.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
            report.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZone_ID)"))
        End If

        If includePeople Then
            Dim peopleReport As New ReaderAccessPeople
            peopleReport.DataSource = ds.Tables("People")
            ' People are filtered per group in the same way: a PeopleGroup string parameter,
            ' compared with CStr(Fields.Group_ID) of each people row.
            peopleReport.ReportParameters.Add(New ReportParameter("PeopleGroup", ReportParameterType.[String], ""))
            peopleReport.Filters.Add(New Filter("=CStr(Fields.Group_ID)", FilterOperator.Equal, "=Parameters.PeopleGroup.Value"))
            ' The person-type column is only switched on here and never switched off, so the
            ' designer's default applies when the flag is false.
            If includePersonType Then
                peopleReport.PersonTypeHeader.Visible = True
                peopleReport.PersonType.Visible = True
            End If
            report.SubReportPeople.ReportSource = New InstanceReportSource() With {.ReportDocument = peopleReport}
            report.SubReportPeople.ReportSource.Parameters.Add(New Parameter("PeopleGroup", "=CStr(Fields.Group_ID)"))
        End If

        ' report details
        ReaderAccessReportGroup(reportGroups, report)
        ' Groups are added before the detail columns. Both helpers append to the report built
        ' above, so the order of the list entries sets the order of groups and of columns.
        ReaderAccessReportDetails(reportDetails, showACU, report)

        SetReport(report)

    End Sub

    ''' <summary>
    ''' report details group
    ''' </summary>
    ''' <param name="reportGroups">report groups</param>
    ''' <param name="report">report to set</param>
    Private Sub ReaderAccessReportGroup(ByVal reportGroups As List(Of Enums.ReportColumns), ByVal report As ReaderAccess)

        ' groupLocation indents each group header by one more centimetre. With three groups, the
        ' headers start at 0, 1 and 2 cm, all 0.2 cm down.
        Dim groupLocation As Integer = 0
        For Each item In reportGroups
            Dim reportGroup As New Telerik.Reporting.Group
            Dim textBox As New Telerik.Reporting.TextBox
            Dim reportGroupName = item.ToString()

            ' For the Reader column the header shows the report function My.ReaderName applied to
            ' reader and direction. Every other column shows the field named after the enum value.
            textBox.Value = If(item = Enums.ReportColumns.Reader, "= My.ReaderName(Fields.Reader, Fields.Direction)", "=Fields." & reportGroupName)

            textBox.Name = reportGroupName
            textBox.Style.Font.Name = "Arial"
            textBox.Style.Font.Bold = True
            textBox.Style.Font.Size = Unit.Point(12)
            textBox.Style.Color = System.Drawing.Color.Navy
            textBox.Width = Cm(10)
            textBox.Height = Cm(1)
            textBox.Location = New PointU(New Unit(groupLocation, UnitType.Cm), New Unit(0.2, UnitType.Cm))
            ' The group and text box names come from the enum name, so two equal entries in
            ' reportGroups would give two groups with the same name.
            reportGroup.Name = "Group" + reportGroupName
            ' The expression is built from the enum name, so every ReportColumns value used
            ' here must match a column in the CYVORIALs table.
            reportGroup.Groupings.Add(New Grouping("=Fields." & reportGroupName))
            ' Each group gets its own 0.6 cm header section holding only the text box above.
            Dim _groupHeaderSection = New GroupHeaderSection()
            reportGroup.GroupHeader = _groupHeaderSection
            reportGroup.GroupHeader.Items.Add(textBox)
            reportGroup.GroupHeader.Height = Cm(0.6)
            report.Groups.Add(reportGroup)
            groupLocation += 1
        Next
    End Sub

    ''' <summary>
    ''' report details
    ''' </summary>
    ''' <param name="reportDetails">report details</param>
    ''' <param name="showACU">show ACU</param>
    ''' <param name="report">report to set</param>
    Private Sub ReaderAccessReportDetails(ByVal reportDetails As List(Of Enums.ReportColumns), ByVal showACU As Boolean, ByVal report As ReaderAccess)

        Dim reportDetailLocation As Integer = 0
        Dim length As Integer

        ' Columns are 6 cm wide when Direction is listed and showACU is set, and 8 cm otherwise.
        ' showACU alone, without Direction in the list, keeps the 8 cm width.
        If reportDetails.Contains(Enums.ReportColumns.Direction) AndAlso showACU Then
            length = 6
        Else
            length = 8
        End If
        For Each item In reportDetails
            Dim textBox As New Telerik.Reporting.TextBox
            ' Time zone cells go through My.NoAccessTimeZone and get a default colour. Two
            ' conditional rules below replace that colour for two fixed zone identifiers.
            If item = Enums.ReportColumns.TimeZone Then
                textBox.Value = "= My.NoAccessTimeZone(Fields.TimeZone)"
                textBox.Style.Color = System.Drawing.Color.FromArgb(136, 183, 224)

                Dim noAccessFormattingRule As FormattingRule = New FormattingRule()
                ' The rule fires only when the row's TimeZone_ID, converted to a string, equals
                ' the literal identifier exactly. It then applies its own colour, a 10 pt font and
                ' top alignment. The second rule works the same with a different literal.
                noAccessFormattingRule.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=""846e966e-0000-0000-0000-0000846e966e"""))
                noAccessFormattingRule.Style.Color = System.Drawing.Color.FromArgb(249, 1, 1)
                noAccessFormattingRule.Style.Font.Size = Unit.Point(10)
                noAccessFormattingRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
                textBox.ConditionalFormatting.Add(noAccessFormattingRule)
                Dim personAccessFormattingRule As FormattingRule = New FormattingRule()
                personAccessFormattingRule.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=""846e966e-2400-2400-2400-2400846e966e"""))
                personAccessFormattingRule.Style.Color = System.Drawing.Color.FromArgb(140, 181, 116)
                personAccessFormattingRule.Style.Font.Size = Unit.Point(10)
                personAccessFormattingRule.Style.VerticalAlign = Telerik.Reporting.Drawing.VerticalAlign.Top
                textBox.ConditionalFormatting.Add(personAccessFormattingRule)
            ElseIf item = Enums.ReportColumns.Reader Then
                textBox.Value = "= My.ReaderName(Fields.Reader, Fields.Direction)"
            Else
                ' The remaining columns bind straight to the field named after the enum value,
                ' which must exist in the CYVORIALs table.
                textBox.Value = "=Fields." & item.ToString()
            End If

            textBox.Name = item.ToString()
            textBox.Style.Font.Name = "Arial"
            textBox.Style.Font.Size = Unit.Point(10)
            textBox.Width = Cm(length)
            textBox.Height = Cm(0.6)

            ' Columns sit side by side. With 8 cm columns the left margin is 2 cm, giving x of 2,
            ' 10 and 18 cm for three columns. With 6 cm columns the margin is 1 cm, giving 1, 7
            ' and 13 cm.
            If length = 8 Then
                textBox.Location = New PointU(New Unit(length * reportDetailLocation + 2, UnitType.Cm), New Unit(0, UnitType.Cm))
            Else
                textBox.Location = New PointU(New Unit(length * reportDetailLocation + 1, UnitType.Cm), New Unit(0, UnitType.Cm))
            End If

            report.Detail.Items.Add(textBox)
            reportDetailLocation += 1
        Next
    End Sub

    ''' <summary>
    ''' Group Access Report constructor
    ''' </summary>
    ''' <param name="reportSite">reportSite</param>
    ''' <param name="groupIDs">groupIDs</param>
    ''' <param name="allGroupsSelected">allGroupsSelected</param>
    ''' <param name="includeReaders">includeReaders</param>
    ''' <param name="includeSchedule">includeSchedule</param>
    ''' <param name="includePersonType">includePersonType</param>
    ''' <param name="includeOptionalField">includeOptionalField</param>
    ''' <param name="optionalFieldID">optionalFieldID</param>
    ''' <param name="optionalFieldName">optionalFieldName</param>
    ''' <param name="sortBySurname">sortBySurname</param>
    ' Group Access 
    Public Sub New(ByVal reportSite As Site, ByVal groupIDs As List(Of Guid), ByVal allGroupsSelected As Boolean, ByVal includeReaders As Boolean, _
                    ByVal includeSchedule As Boolean, ByVal includePersonType As Boolean, ByVal includeOptionalField As Boolean, ByVal optionalFieldID As Guid, ByVal optionalFieldName As String, ByVal sortBySurname As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.GroupAccess(reportSite.ID, groupIDs, allGroupsSelected, includeReaders, includeSchedule, includePersonType, includeOptionalField, optionalFieldID, sortBySurname, False)
        ' No data set means no report.
        If ds Is Nothing Then Exit Sub

        Dim report As New GroupAccess
        report.DataSource = ds.Tables("GroupAccess")
        report.SiteName.Value = reportSite.Name
        ' With both extras, the designer layout is kept and only the heading is filled in.
        ' Otherwise the credential column shrinks to 6 cm, and whichever single extra is requested
        ' moves to 12.5 cm in the same 6 cm width. When neither is requested, both are hidden.
        If includeOptionalField AndAlso includePersonType Then
            report.OptionalFieldHeader.Value = optionalFieldName
        Else
            report.CredentialHeader.Size = New SizeU(Cm(6), Cm(0.6))
            report.Credential.Size = New SizeU(Cm(6), Cm(0.5))

            If includeOptionalField Then
                report.OptionalFieldHeader.Value = optionalFieldName
                report.OptionalFieldHeader.Location = New PointU(Cm(12.5), Cm(1.6))
                report.OptionalFieldHeader.Size = New SizeU(Cm(6), Cm(0.6))
                report.OptionalField.Location = New PointU(Cm(12.5), Cm(0))
                report.OptionalField.Size = New SizeU(Cm(6), Cm(0.5))
            Else
                report.OptionalFieldHeader.Visible = False
                report.OptionalField.Visible = False
            End If
            If includePersonType Then
                report.PersonTypeHeader.Location = New PointU(Cm(12.5), Cm(1.6))
                report.PersonTypeHeader.Size = New SizeU(Cm(6), Cm(0.6))
                report.PersonType.Location = New PointU(Cm(12.5), Cm(0))
                report.PersonType.Size = New SizeU(Cm(6), Cm(0.5))

            Else
                report.PersonTypeHeader.Visible = False
                report.PersonType.Visible = False
            End If
        End If

        ' Readers are bound once and filtered for each group through a Group string parameter
        ' compared with CStr(Fields.Group_ID). The parent passes its row's Group_ID.
        If includeReaders Then
            Dim readersReport As New GroupAccessReaders
            readersReport.DataSource = ds.Tables("Readers")
            readersReport.ReportParameters.Add(New ReportParameter("Group", ReportParameterType.[String], ""))
            readersReport.Filters.Add(New Filter("=CStr(Fields.Group_ID)", FilterOperator.Equal, "=Parameters.Group.Value"))
            report.SubReportReaders.ReportSource = New InstanceReportSource() With {.ReportDocument = readersReport}
            report.SubReportReaders.ReportSource.Parameters.Add(New Parameter("Group", "=CStr(Fields.Group_ID)"))

            ' Schedules nest under readers, not under the group, and are keyed by TimeZone_ID the
            ' same way as in the reader access report. Without includeReaders they are never
            ' attached.
            If includeSchedule Then
                Dim schedulesReport As New ReaderAccessSchedules
                schedulesReport.DataSource = ds.Tables("Schedules")
                schedulesReport.ReportParameters.Add(New ReportParameter("TimeZone", ReportParameterType.[String], ""))
                schedulesReport.Filters.Add(New Filter("=CStr(Fields.TimeZone_ID)", FilterOperator.Equal, "=Parameters.TimeZone.Value"))
                readersReport.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
                readersReport.SubReportSchedules.ReportSource.Parameters.Add(New Parameter("TimeZone", "=Cstr(Fields.TimeZone_ID)"))
            End If
        End If

        SetReport(report)
    End Sub


    ''' <summary>
    ''' An already built report generator is shown as is, with no query or layout changes here.
    ''' </summary>
    Public Sub New(ByVal generatedReport As AlarmWatchReportGenerator)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetReport(generatedReport)

    End Sub

    ''' <summary>
    ''' Site Setup Report Constructor
    ''' </summary>
    ''' <param name="siteID">Selected Site</param>
    ''' <param name="usersSelected">Users Option</param>
    ''' <param name="panelsSelected">Panels Option</param>
    ''' <param name="doorsSelected">Doors Option</param>
    ''' <param name="readersSelected">Readers Option</param>
    ''' <param name="auxiliaryOutputsSelected">Auxiliary Outputs option</param>
    ''' <param name="inputsSelected">Inputs Option</param>
    ''' <param name="iocbInputsSelected">IO CB Inputs Option</param>
    ''' <param name="iocbOutputsSelected">IO CB Outputs Option</param>
    ''' <param name="iocbRulesSelected">IO CB Rules Option</param>
    ''' <param name="globalIOsSelected">Global IOs Option</param>
    ''' <param name="banksSelected">Banks Option</param>
    ''' <param name="schedulesSelected">Schedules Option</param>
    ''' <param name="doorSchedulesSelected">Door Schadules Option</param>
    ''' <param name="readerSchedulesSelected">Reader Schedules Option</param>
    ''' <param name="auxiliaryOutputSchedulesSelected">Auxiliary Outputs Schedules Option</param>
    ''' <param name="inputSchedulesSelected">Input Schedules Option</param>
    ''' <param name="iocbInputSchedulesSelected">IO CB Inputs Schedules Option</param>
    ''' <param name="iocbOutputSchedulesSelected">IO CB Outputs Schedules Option</param>
    ''' <param name="floorSchedulesSelected">Floor Schedules Option</param>
    ''' <param name="groupsSelected">Groups Option</param>
    ''' <param name="doorGALsSelected">Door GALs Option</param>
    ''' <param name="elevatorGALsSelected">Elevator GALs Option</param>
    ''' <param name="present3Selected">PRESENT3 Option</param>
    ''' <param name="holidaysSelected">Holidays Option</param>
    Friend Sub New(ByVal siteID As Guid, ByVal usersSelected As Boolean, ByVal panelsSelected As Boolean, ByVal doorsSelected As Boolean, ByVal readersSelected As Boolean, _
                   ByVal auxiliaryOutputsSelected As Boolean, ByVal inputsSelected As Boolean, ByVal iocbInputsSelected As Boolean, ByVal iocbOutputsSelected As Boolean, _
                   ByVal iocbRulesSelected As Boolean, ByVal globalIOsSelected As Boolean, ByVal banksSelected As Boolean, ByVal schedulesSelected As Boolean, _
                   ByVal doorSchedulesSelected As Boolean, ByVal readerSchedulesSelected As Boolean, ByVal auxiliaryOutputSchedulesSelected As Boolean, ByVal inputSchedulesSelected As Boolean, _
                   ByVal iocbInputSchedulesSelected As Boolean, ByVal iocbOutputSchedulesSelected As Boolean, ByVal floorSchedulesSelected As Boolean, ByVal groupsSelected As Boolean, _
                   ByVal doorGALsSelected As Boolean, ByVal elevatorGALsSelected As Boolean, ByVal present3Selected As Boolean, ByVal holidaysSelected As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.SiteSetup(siteID, usersSelected, panelsSelected, doorsSelected, readersSelected, auxiliaryOutputsSelected, _
                        inputsSelected, iocbInputsSelected, iocbOutputsSelected, iocbRulesSelected, globalIOsSelected, banksSelected, schedulesSelected, _
                        doorSchedulesSelected, readerSchedulesSelected, auxiliaryOutputSchedulesSelected, inputSchedulesSelected, iocbInputSchedulesSelected, _
                        iocbOutputSchedulesSelected, floorSchedulesSelected, groupsSelected, doorGALsSelected, elevatorGALsSelected, present3Selected, holidaysSelected)
        ' No data set means no report.
        If ds Is Nothing Then Exit Sub
        Dim report As New SiteSetup
        report.DataSource = ds.Tables("Site")

        ' Add users subreport if needed
        If usersSelected Then
            Dim usersReport As New SiteUsers
            usersReport.DataSource = ds.Tables("Users")
            ' Unselected sections never get a ReportSource assigned here, so they stay as the
            ' designer left them.
            report.SubReportUsers.ReportSource = New InstanceReportSource() With {.ReportDocument = usersReport}
        End If

        ' Add panels and executive group subreports if needed
        If panelsSelected Then
            Dim panelsReport As New SitePanels
            panelsReport.DataSource = ds.Tables("Panels")
            Dim executiveGroupsReport As New SitePanelExecutiveGroups
            executiveGroupsReport.DataSource = ds.Tables("ExecutiveGroups")
            ' Executive groups are keyed per panel by a string PanelID parameter from each panel
            ' row.
            panelsReport.SubReportExecutiveGroups.ReportSource = New InstanceReportSource() With {.ReportDocument = executiveGroupsReport}
            panelsReport.SubReportExecutiveGroups.ReportSource.Parameters.Add(New Parameter("PanelID", "= CStr(Fields.PanelID)"))
            report.SubReportPanels.ReportSource = New InstanceReportSource() With {.ReportDocument = panelsReport}
        End If

        ' Add doors, and EPlex Doors subreports if needed
        If doorsSelected Then
            Dim doorsReport As New SiteDoors
            doorsReport.DataSource = ds.Tables("Doors")
            report.SubReportDoors.ReportSource = New InstanceReportSource() With {.ReportDocument = doorsReport}

            'EPlex Doors are optional
            If Not ds.Tables("EPLexDoors") Is Nothing AndAlso ds.Tables("EPLexDoors").Rows.Count > 0 Then
                ' Each of the two optional door subreports is attached only when its table exists
                ' and has rows, so an empty table leaves its section unset.
                Dim ePlexDoorsReport As New SiteEPlexDoors
                ePlexDoorsReport.DataSource = ds.Tables("EPLexDoors")
                report.SubReportEPlexDoors.ReportSource = New InstanceReportSource() With {.ReportDocument = ePlexDoorsReport}
            End If
            'Best doors are optional
            If Not ds.Tables("BestDoors") Is Nothing AndAlso ds.Tables("BestDoors").Rows.Count > 0 Then
                Dim bestDoorsReport As New SiteBestDoors
                bestDoorsReport.DataSource = ds.Tables("BestDoors")
                report.SubReportBestDoors.ReportSource = New InstanceReportSource() With {.ReportDocument = bestDoorsReport}
            End If
        End If

        ' Add readers subreports
        If readersSelected Then
            Dim readersReport As New SiteReaders
            readersReport.DataSource = ds.Tables("Readers")
            report.SubReportReaders.ReportSource = New InstanceReportSource() With {.ReportDocument = readersReport}
        End If
        ' Add auxiliary outputs subreports if needed
        If auxiliaryOutputsSelected Then
            Dim auxiliaryOutputsReport As New SiteAuxiliaryOutputs
            auxiliaryOutputsReport.DataSource = ds.Tables("AuxiliaryOutputs")
            report.SubReportAuxiliaryOutputs.ReportSource = New InstanceReportSource() With {.ReportDocument = auxiliaryOutputsReport}
        End If

        ' Add inputs subreports if needed
        If inputsSelected Then
            Dim inputsReport As New SiteInputs
            inputsReport.DataSource = ds.Tables("Inputs")
            report.SubReportInputs.ReportSource = New InstanceReportSource() With {.ReportDocument = inputsReport}
        End If

        ' Add IO CB inputs subreports if needed
        If iocbInputsSelected Then
            Dim iocbReport As New SiteIOCBs
            iocbReport.DataSource = ds.Tables("IOCBs")
            ' The inputs and outputs sections use the same class and the same IOCBs table. They
            ' are told apart by the IOCBType parameter, 1 for inputs and 0 for outputs, and by
            ' their localized titles.
            iocbReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBInputs")
            report.SubReportIOCBInputs.ReportSource = New InstanceReportSource() With {.ReportDocument = iocbReport}
            report.SubReportIOCBInputs.ReportSource.Parameters.Add("IOCBType", "=1")
        End If

        ' Add IO CB outputs subreports if needed
        If iocbOutputsSelected Then
            Dim iocbReport As New SiteIOCBs
            iocbReport.DataSource = ds.Tables("IOCBs")
            iocbReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBOutputs")
            report.SubReportIOCBOutputs.ReportSource = New InstanceReportSource() With {.ReportDocument = iocbReport}
            report.SubReportIOCBOutputs.ReportSource.Parameters.Add("IOCBType", "=0")
        End If

        ' Add IO CB rules subreports if needed
        If iocbRulesSelected Then
            Dim iocbRulesReport As New SiteIOCBRules
            iocbRulesReport.DataSource = ds.Tables("IOCBRules")
            report.SubReportIOCBRules.ReportSource = New InstanceReportSource() With {.ReportDocument = iocbRulesReport}
        End If

        ' Add global IOs subreports if needed
        If globalIOsSelected Then
            Dim globalIOsReport As New SiteGlobalIOs
            globalIOsReport.DataSource = ds.Tables("GlobalIOs")
            report.SubReportGlobalIOs.ReportSource = New InstanceReportSource() With {.ReportDocument = globalIOsReport}
        End If

        ' Add banks, floors and ECUs subreports if needed
        If banksSelected Then
            ' Floors and ECUs are both keyed by the bank row's BankID passed as a string. They
            ' hang off the banks report, which is attached to the site report last.
            Dim banksReport As New SiteBanks
            banksReport.DataSource = ds.Tables("Banks")
            Dim floorsReport As New SiteBankFloors
            floorsReport.DataSource = ds.Tables("BankFloors")
            banksReport.SubReportFloors.ReportSource = New InstanceReportSource() With {.ReportDocument = floorsReport}
            banksReport.SubReportFloors.ReportSource.Parameters.Add(New Parameter("BankID", "= CStr(Fields.BankID)"))
            Dim ecusReport As New SiteBankECUs
            ecusReport.DataSource = ds.Tables("BankECUs")
            banksReport.SubReportECUs.ReportSource = New InstanceReportSource() With {.ReportDocument = ecusReport}
            banksReport.SubReportECUs.ReportSource.Parameters.Add(New Parameter("BankID", "= CStr(Fields.BankID)"))
            report.SubReportBanks.ReportSource = New InstanceReportSource() With {.ReportDocument = banksReport}
        End If

        ' Add the schedules subreports if needed
        If schedulesSelected Then
            Dim schedulesReport As New SiteSchedules
            schedulesReport.DataSource = ds.Tables("Schedules")
            Dim fpiReport As New SiteScheduleFPI
            fpiReport.DataSource = ds.Tables("ScheduleFPI")
            ' Each schedule row passes TimeZoneID as a string to its FPI subreport.
            schedulesReport.SubReportScheduleFPI.ReportSource = New InstanceReportSource() With {.ReportDocument = fpiReport}
            schedulesReport.SubReportScheduleFPI.ReportSource.Parameters.Add(New Parameter("TimeZoneID", "= CStr(Fields.TimeZoneID)"))
            report.SubReportSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
        End If

        ' Add door schedules and Door Group schedules
        If doorSchedulesSelected Then
            Dim doorSchedulesReport As New SiteDoorSchedules
            ' The door schedules section rebinds the Doors table used by the doors section. Both
            ' read the same rows with different layouts.
            doorSchedulesReport.DataSource = ds.Tables("Doors")
            report.SubReportDoorSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = doorSchedulesReport}

            ' Add EPlex Doors Group schedules
            If Not ds.Tables("DoorGroups") Is Nothing AndAlso ds.Tables("DoorGroups").Rows.Count > 0 Then
                Dim ePlexDoorGroupSchedulesReport As New SiteEPlexDoorSchedules
                ePlexDoorGroupSchedulesReport.DataSource = ds.Tables("DoorGroups")
                ' This subreport gets its group rows as its data source and the group schedules
                ' through a separate table property.
                ePlexDoorGroupSchedulesReport.DoorGroupSchedulesDT = ds.Tables("DoorGroupSchedules")

                report.SubReportEPlexDoorSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = ePlexDoorGroupSchedulesReport}
            End If

            ' Add Best Doors Group schedules
            If Not ds.Tables("BestDoorGroupSchedules") Is Nothing AndAlso ds.Tables("BestDoorGroupSchedules").Rows.Count > 0 Then
                Dim bestDoorGroupSchedulesReport As New SiteBestDoorGroupSchedules
                bestDoorGroupSchedulesReport.DataSource = ds.Tables("BestDoorGroupSchedules")

                report.SubReportBestDoorGroupSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = bestDoorGroupSchedulesReport}
            End If
        End If

        ' Add reader schedules subreports if needed
        If readerSchedulesSelected Then
            Dim readerSchedulesReport As New SiteReaderSchedules
            ' The reader, auxiliary output and input schedule sections reuse the tables of the
            ' matching non-schedule sections.
            readerSchedulesReport.DataSource = ds.Tables("Readers")
            report.SubReportReaderSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = readerSchedulesReport}
        End If

        ' Add auxiliary output schedules subreports if needed
        If auxiliaryOutputSchedulesSelected Then
            Dim auxiliaryOutputSchedulesReport As New SiteAuxiliaryOutputSchedules
            auxiliaryOutputSchedulesReport.DataSource = ds.Tables("AuxiliaryOutputs")
            report.SubReportAuxiliaryOutputSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = auxiliaryOutputSchedulesReport}
        End If

        ' Add input schedules subreports if needed
        If inputSchedulesSelected Then
            Dim inputSchedulesReport As New SiteInputSchedules
            inputSchedulesReport.DataSource = ds.Tables("Inputs")
            report.SubReportInputSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = inputSchedulesReport}
        End If

        ' Add IO CB input schedules subreports if needed
        If iocbInputSchedulesSelected Then
            Dim iocbInputSchedulesReport As New SiteIOCBSchedules
            ' Same split as the IO sections above: one table, with IOCBType 1 and 0 telling input
            ' schedules from output schedules.
            iocbInputSchedulesReport.DataSource = ds.Tables("IOCBs")
            iocbInputSchedulesReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBInputSchedules")
            iocbInputSchedulesReport.IOCBNameHeader.Value = LocalizationExtension.GetResource("IOCBInput")
            report.SubReportIOCBInputSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = iocbInputSchedulesReport}
            report.SubReportIOCBInputSchedules.ReportSource.Parameters.Add("IOCBType", "=1")
        End If

        ' Add IO CB output schedules subreports if needed
        If iocbOutputSchedulesSelected Then
            Dim iocbOutputSchedulesReport As New SiteIOCBSchedules
            iocbOutputSchedulesReport.DataSource = ds.Tables("IOCBs")
            iocbOutputSchedulesReport.ReportTitle.Value = LocalizationExtension.GetResource("IOCBOutputSchedules")
            iocbOutputSchedulesReport.IOCBNameHeader.Value = LocalizationExtension.GetResource("IOCBOutput")
            report.SubReportIOCBOutputSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = iocbOutputSchedulesReport}
            report.SubReportIOCBOutputSchedules.ReportSource.Parameters.Add("IOCBType", "=0")
        End If

        ' Add floor schedules subreports if needed
        If floorSchedulesSelected Then
            Dim floorSchedulesReport As New SiteBankFloorSchedules
            floorSchedulesReport.DataSource = ds.Tables("BankFloors")
            report.SubReportFloorSchedules.ReportSource = New InstanceReportSource() With {.ReportDocument = floorSchedulesReport}
        End If

        ' Add groups subreports
        If groupsSelected Then
            Dim groupsReport As New SiteGroups
            groupsReport.DataSource = ds.Tables("Groups")
            report.SubReportGroups.ReportSource = New InstanceReportSource() With {.ReportDocument = groupsReport}
        End If

        ' Add door GALs subreports if needed
        If doorGALsSelected Then
            Dim galsReport As New SiteDoorGALs
            ' GAL groups drive this section. Their readers are keyed by GroupID passed as a string
            ' from each group row.
            galsReport.DataSource = ds.Tables("GALGroups")
            Dim readersReport As New SiteDoorGALReaders
            readersReport.DataSource = ds.Tables("GALReaders")

            galsReport.SubReportDoorGALReaders.ReportSource = New InstanceReportSource() With {.ReportDocument = readersReport}
            galsReport.SubReportDoorGALReaders.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
            report.SubReportDoorGALs.ReportSource = New InstanceReportSource() With {.ReportDocument = galsReport}

            ' This nested section is attached only when its table is present and not empty.
            If Not ds.Tables("GALEPlex") Is Nothing AndAlso ds.Tables("GALEPlex").Rows.Count > 0 Then
                ' Add EPlex Door access subreports if needed
                Dim ePlexDoorGalsReport As New SiteEPlexDoorGALs
                ' DataTable.Select returns only the GALGroups rows whose IsEPlex column equals 1,
                ' as an array of rows, and that array becomes the data source.
                ePlexDoorGalsReport.DataSource = ds.Tables("GALGroups").Select("IsEPlex = 1")
                Dim ePlexDoorGroupsReport As New SiteEPlexDoorGAL
                ePlexDoorGroupsReport.DataSource = ds.Tables("GALEPlex")

                ePlexDoorGalsReport.SubReportEPlexDoorGAL.ReportSource = New InstanceReportSource() With {.ReportDocument = ePlexDoorGroupsReport}
                ePlexDoorGalsReport.SubReportEPlexDoorGAL.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
                report.SubReportEPlexGroupAccessLevels.ReportSource = New InstanceReportSource() With {.ReportDocument = ePlexDoorGalsReport}
            End If

            If Not ds.Tables("GALBest") Is Nothing AndAlso ds.Tables("GALBest").Rows.Count > 0 Then
                ' Add Best Door access subreports if needed
                Dim bestDoorGalsReport As New SiteBestDoorGALs
                ' Unlike the filter above, this report gets the whole GALGroups table.
                bestDoorGalsReport.DataSource = ds.Tables("GALGroups")
                Dim bestDoorGroupsReport As New SiteBestDoorGAL
                bestDoorGroupsReport.DataSource = ds.Tables("GALBest")

                bestDoorGalsReport.SubReportBestDoorGAL.ReportSource = New InstanceReportSource() With {.ReportDocument = bestDoorGroupsReport}
                bestDoorGalsReport.SubReportBestDoorGAL.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
                report.SubReportBestDoorGALs.ReportSource = New InstanceReportSource() With {.ReportDocument = bestDoorGalsReport}
            End If
        End If

        ' Add elevator GALs subreports if needed
        If elevatorGALsSelected Then
            Dim elevatorGalsReport As New SiteElevatorGALs
            ' Elevator GALs also use GALGroups, with floors keyed by GroupID.
            elevatorGalsReport.DataSource = ds.Tables("GALGroups")
            Dim elevatorGroupsReport As New SiteElevatorGALFloors
            elevatorGroupsReport.DataSource = ds.Tables("GALFloors")
            elevatorGalsReport.SubReportElevatorGALFloors.ReportSource = New InstanceReportSource() With {.ReportDocument = elevatorGroupsReport}
            elevatorGalsReport.SubReportElevatorGALFloors.ReportSource.Parameters.Add(New Parameter("GroupID", "= CStr(Fields.GroupID)"))
            report.SubReportElevatorGALs.ReportSource = New InstanceReportSource() With {.ReportDocument = elevatorGalsReport}
        End If

        ' Add PRESENT3 subreports if needed
        If present3Selected Then
            ' Groups, time zones and partitions are three sibling subreports, each keyed by the
            ' reader row's ReaderID as a string.
            Dim present3Report As New SitePresent3s
            present3Report.DataSource = ds.Tables("P3Readers")
            Dim groupsReport As New SitePresent3Groups
            groupsReport.DataSource = ds.Tables("P3Groups")
            present3Report.SubReportP3Groups.ReportSource = New InstanceReportSource() With {.ReportDocument = groupsReport}
            present3Report.SubReportP3Groups.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            Dim schedulesReport As New SitePresent3Schedules
            schedulesReport.DataSource = ds.Tables("P3TimeZones")
            present3Report.SubReportP3TimeZones.ReportSource = New InstanceReportSource() With {.ReportDocument = schedulesReport}
            present3Report.SubReportP3TimeZones.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            Dim partitionsReport As New SitePresent3Partitions
            partitionsReport.DataSource = ds.Tables("P3Partitions")
            present3Report.SubReportP3Partitions.ReportSource = New InstanceReportSource() With {.ReportDocument = partitionsReport}
            present3Report.SubReportP3Partitions.ReportSource.Parameters.Add(New Parameter("ReaderID", "= CStr(Fields.ReaderID)"))
            report.SubReportPresent3.ReportSource = New InstanceReportSource() With {.ReportDocument = present3Report}
        End If

        ' Add holidays subreport if needed
        If holidaysSelected Then
            Dim holidaysReport As New SiteHolidays
            holidaysReport.DataSource = ds.Tables("Holidays")
            report.SubReportHolidays.ReportSource = New InstanceReportSource() With {.ReportDocument = holidaysReport}

            ' When the first optional column group is off, the second group's value and header
            ' take over its position so no gap is left. The first group is shown only when its
            ' flag is set, and the second only when its own flag is set.
            If (ApplicationSettings.AppSettings.EPlexVisible) Then
                holidaysReport.EPlex.Visible = True
                holidaysReport.EPlexHeader.Visible = True
            Else
                holidaysReport.Best.Location = holidaysReport.EPlex.Location
                holidaysReport.BestHeader.Location = holidaysReport.EPlexHeader.Location
            End If

            If (ApplicationSettings.AppSettings.BestVisible) Then
                holidaysReport.Best.Visible = True
                holidaysReport.BestHeader.Visible = True
            End If
        End If

        ' The site report is handed over only after every selected section has been wired.
        SetReport(report)
    End Sub


    ''' <summary>
    ''' System log report constructor
    ''' </summary>
    ''' <param name="dt">dt</param>
    ''' <param name="includeReportSettings">includeReportSettings</param>
    ''' <param name="reportSettings">reportSettings</param>
    Public Sub New(ByVal dt As System.Data.DataTable, ByVal includeReportSettings As Boolean, ByVal reportSettings As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim report As New SystemLog
        ' The caller supplies the table, so there is no Nothing check here; only the settings
        ' footer is configured.
        report.DataSource = dt
        If (includeReportSettings) Then
            report.ReportSettings.Value = reportSettings
            report.ReportFooter.Visible = True
        Else
            report.ReportFooter.Visible = False
        End If
        SetReport(report)

    End Sub

    ' Schedule Assignment
    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="reportSite">Selected site</param>
    ''' <param name="reportTimeZone">Selected time zone</param>
    ''' <param name="hasFirstPersonIn">Has first person in option value</param>
    Public Sub New(ByVal reportSite As Site, ByVal reportTimeZone As TimeZone, ByVal hasFirstPersonIn As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataView = CreateReport.TimeZoneAssignment(reportSite.ID, reportTimeZone)

        ' TimeZoneAssignment returns a DataView, and it is bound directly.
        If dt Is Nothing Then Exit Sub

        Dim report As New ScheduleAssignment
        report.DataSource = dt
        report.SiteName.Value = reportSite.Name
        report.TimeZoneName.Value = reportTimeZone.Name

        ' Type value
        report.TimeZoneType.Value = String.Concat(Utils.GetResource("Type"), ": ", Utils.GetEnumResource(reportTimeZone.Type.ToString))

        ' First person in
        If reportTimeZone.Type = Enums.ScheduleTypes.OpeningHours Then

            ' The first-person-in line appears only for opening-hours schedules, as the localized
            ' label followed by Yes or No. Every other type gets an empty string so the box shows
            ' nothing.
            report.FirstPersonIn.Value = LocalizationExtension.GetResource("FirstPersonIn") & ": "

            If hasFirstPersonIn Then
                report.FirstPersonIn.Value += Utils.GetResource("Yes")
            Else
                report.FirstPersonIn.Value += Utils.GetResource("No")
            End If

        Else
            report.FirstPersonIn.Value = ""
        End If

        SetReport(report)
    End Sub


    ''' <summary>
    ''' Reporter View  report constructor
    ''' </summary>
    ''' <param name="generatedReport">generatedReport</param>
    Public Sub New(ByVal generatedReport As TransactionReportGenerator)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetReport(generatedReport)

    End Sub
    ''' <summary>
    ''' Transaction response report constructor
    ''' </summary>
    ''' <param name="reportTransaction">reportTransaction</param>
    ' Transaction Response Report
    Public Sub New(ByVal reportTransaction As Transaction)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim commentsReport As New TransactionResponseComments()
        ' The transaction object itself is the data source, so the report's fields read its
        ' properties directly.
        commentsReport.DataSource = reportTransaction

        ' Without a response, the last-updated text is cleared.
        If (reportTransaction.Response Is Nothing) Then
            commentsReport.LastUpdated.Value = String.Empty
        End If

        ' Contacts and emergency contacts are read only when response instructions exist; each
        ' part is attached only if it is not Nothing.
        If Not reportTransaction.ResponseInstruction Is Nothing Then

            'Contacts
            If Not reportTransaction.ResponseInstruction.Contacts Is Nothing Then
                Dim contactsReport As New ResponseContacts
                contactsReport.DataSource = reportTransaction.ResponseInstruction.Contacts
                ' The site is reached through two Parent links: the instruction's parent is cast
                ' to TransactionSettings, and that object's parent is cast to Site.
                Dim contactSite = CType(TryCast(reportTransaction.ResponseInstruction.Parent, TransactionSettings).Parent, Site)
                Dim OptionalFieldList As New List(Of TransactionResponseReportContacts)
                ' Contacts and their optional fields are flattened into one list with an entry per
                ' contact per field. Two contacts with 3 and 1 fields give 4 entries, and a
                ' contact with no fields adds none.
                For Each responseContact As Contact In reportTransaction.ResponseInstruction.Contacts
                    For Each contactOptionalField As OptionalField In responseContact.OptionalFields
                        OptionalFieldList.Add(New TransactionResponseReportContacts(responseContact.Person, contactOptionalField, contactSite))
                    Next
                Next

                contactsReport.OptionFieldsSubReport.ReportSource = New InstanceReportSource() With {.ReportDocument = New ContactOptionalFields() With {.DataSource = OptionalFieldList}}
                ' The flattened list is filtered per contact row by the person identifier, reached
                ' as Fields.Person.ID and converted to a string.
                contactsReport.OptionFieldsSubReport.ReportSource.Parameters.Add(New Parameter("PersonID", "= CStr(Fields.Person.ID)"))
                commentsReport.ContactSubReport.ReportSource = New InstanceReportSource() With {.ReportDocument = contactsReport}
            End If

            'Emergency contacts

            If Not reportTransaction.ResponseInstruction.EmergencyContacts Is Nothing Then
                Dim emergencyContactsReport As New EmergencyContacts
                ' Emergency contacts are bound directly, without parameters.
                emergencyContactsReport.DataSource = reportTransaction.ResponseInstruction.EmergencyContacts
                commentsReport.EmergencyContactsSubReport.ReportSource = New InstanceReportSource() With {.ReportDocument = emergencyContactsReport}
            End If

        Else
            ' With no instructions, the section is hidden and collapsed to zero height so the
            ' report shows no blank band.
            commentsReport.ResponseInstructionsSection.Visible = False
            commentsReport.ResponseInstructionsSection.Height = Cm(0)
        End If

        SetReport(commentsReport)

    End Sub


    ''' <summary>
    ''' Create Memory View report from memory view list
    ''' </summary>
    ''' <param name="Panel_Name">ACU Name</param>
    ''' <param name="Bank">Bank number</param>
    ''' <param name="MVList">Memory View list</param>
    Public Sub New(ByVal Panel_Name As String, ByVal Bank As Integer, ByVal MVList As MemoryViewList)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim report As New MemoryViewReport
        ' The memory view list is bound directly. The panel name and the bank number, converted to
        ' text, are added as string report parameters for the report to display.
        report.DataSource = MVList
        report.ReportParameters.Add(New ReportParameter("ACUName", ReportParameterType.[String], Panel_Name))
        report.ReportParameters.Add(New ReportParameter("BankNumber", ReportParameterType.[String], Bank.ToString))
        SetReport(report)


    End Sub


    ''' <summary>
    ''' Door In Out Summary Report constructor
    ''' </summary>
    ''' <param name="fromDate">fromDate</param>
    ''' <param name="toDate">toDate</param>
    ''' <param name="readerIDs">readerIDs</param>
    ' Door In/Out Summary Report
    Public Sub New(ByVal fromDate As Date, ByVal toDate As Date, ByVal readerIDs As List(Of Guid))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.DoorInOutSummary(readerIDs, fromDate, toDate)

        If dt Is Nothing Then Exit Sub

        Dim report As New DoorInOutSummary
        report.DataSource = dt
        ' Unlike the reports that call ToShortDateString, the dates here go through
        ' String.Format's default conversion. They therefore appear in the culture's general
        ' format, including the time.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From"), fromDate, LocalizationExtension.GetResource("To1"), toDate)
        SetReport(report)

    End Sub


    ' First Usage Report
    Public Sub New(ByVal readerID As Guid, ByVal readerName As String, ByVal fromDate As Date, ByVal toDate As Date)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.FirstUsage(readerID, fromDate, toDate)

        If dt Is Nothing Then Exit Sub

        Dim report As New FirstUsage
        report.DataSource = dt

        ' Reads as the localized date-range label, the short from-date, a dash, the short to-date,
        ' the localized For, then the reader name.
        report.ReportPeriod.Value = String.Format("{0} {1} - {2} {3} {4}", Utils.GetResource("ReportDateRange"), fromDate.ToShortDateString, toDate.ToShortDateString, Utils.GetResource("For"), readerName)

        SetReport(report)

    End Sub
    ''' <summary>
    ''' Door Access Summary constructor
    ''' </summary>
    ''' <param name="readerIDs">readerIDs</param>
    ''' <param name="fromDate">fromDate</param>
    ''' <param name="toDate">toDate</param>
    ' Door Access Summary
    Public Sub New(ByVal readerIDs As List(Of Guid), ByVal fromDate As Date, ByVal toDate As Date)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.DoorAccessSummary(readerIDs, fromDate, toDate)

        If dt Is Nothing Then Exit Sub

        Dim report As New DoorAccessSummary
        report.DataSource = dt
        ' Dates again use the default format, time included, as in the in/out summary.
        report.ReportPeriod.Value = String.Format("{0} {1} {2} {3}", LocalizationExtension.GetResource("From"), fromDate, LocalizationExtension.GetResource("To1"), toDate)
        SetReport(report)
    End Sub


    ''' <summary>
    ''' Total People by Hour report constructor
    ''' </summary>
    ''' <param name="generatedReport">generatedReport</param>
    ' Total People by Hour
    Public Sub New(ByVal generatedReport As TotalPeopleByHourReportGenerator)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        SetReport(generatedReport)

    End Sub

    ' EPlex Door Access Report
    ''' <summary>
    ''' EPlex Door Access report constructor
    ''' </summary>
    ''' <param name="reportSite">the site</param>
    ''' <param name="DoorIDs">the door ids</param>
    ''' <param name="allDoorsSelected">if all doors are selected</param>
    Public Sub New(ByVal reportSite As Site, ByVal DoorIDs As List(Of Guid), ByVal allDoorsSelected As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.EPlexDoorAccess(reportSite.ID, DoorIDs, allDoorsSelected)

        If ds Is Nothing Then Exit Sub

        Dim report As New EPlexDoorAccess
        report.DataSource = ds.Tables("EPlexDoors")
        report.SiteName.Value = reportSite.Name
        ' Door rows drive the report and the people table goes in as a property, so the report
        ' matches people to doors itself.
        report.PeopleDT = ds.Tables("EPlexPeople")
        SetReport(report)

    End Sub

    ' EPlex Door Battery Report
    ''' <summary>
    ''' EPlex Battery Level Report constructor
    ''' </summary>
    ''' <param name="doorIDs">the door ids</param>
    ''' <param name="allDoorsSelected">if all doors is selected</param>
    ''' <param name="reportSite">the site to report on</param>
    Public Sub New(ByVal doorIDs As List(Of Guid), ByVal allDoorsSelected As Boolean, ByVal reportSite As Site)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim dt As DataTable = CreateReport.EPlexBatteryLevel(reportSite.ID, doorIDs, allDoorsSelected)

        If dt Is Nothing Then Exit Sub

        Dim report As New EPlexBatteryLevel
        ' DataView.ToTable(True, ...) keeps only distinct Site_ID and SiteName pairs. A table with
        ' five locks on two sites therefore yields two data rows, and the full table goes to
        ' InfoDT for the detail lines.
        report.DataSource = New DataView(dt).ToTable(True, "Site_ID", "SiteName")
        report.InfoDT = dt
        report.SiteName.Value = reportSite.Name
        SetReport(report)

    End Sub
    ''' <summary>
    ''' EPlex Low Batteries report constructor
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.EPlexLowBatteries()

        If ds Is Nothing Then Exit Sub

        Dim report As New EPlexLowBatteries
        ' Same distinct-site projection as the battery report, taken from the LockInfo table.
        report.DataSource = New DataView(ds.Tables("LockInfo")).ToTable(True, "Site_ID", "SiteName")
        report.InfoDT = ds.Tables("LockInfo")
        SetReport(report)

    End Sub

    'EPlex Gateway Report
    ''' <summary>
    ''' EPlex Gateway Report constructor
    ''' </summary>
    ''' <param name="Gateways">The selected gateways</param>
    Public Sub New(ByVal Gateways As List(Of Gateway))

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim ds As DataSet = CreateReport.GatewayReport(Gateways.Select(Function(g) g.ID).ToList())
        ' The gateways are reduced to their IDs before the query. Gateways drive the report, and
        ' routers and doors are passed in as table properties.
        If ds Is Nothing Then Exit Sub

        Dim report As New GatewayInformation
        report.DataSource = ds.Tables("Gateway")

        report.RouterDT = ds.Tables("Router")
        report.EPlexDoorDT = ds.Tables("EPlexDoor")
        SetReport(report)

    End Sub

    ' Communication Bus Report 


    ''' <summary>
    ''' Communication Bus Report Overload Constructor
    ''' </summary>
    Public Sub New(ByVal notAllSitesAssigned As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim totalRows As Integer = 0
        ' totalRows starts at 0 and is passed into the query. The value it holds afterwards is the
        ' total used in both texts below.
        Dim dt As DataTable = CreateReport.CommunicationBus(notAllSitesAssigned, totalRows)

        If dt Is Nothing Then Exit Sub

        Dim report As New CommunicationBus
        report.DataSource = dt
        report.CommunicationBusDescription.Value = String.Format(Utils.GetResource("CommunicationBusDescription"), totalRows)

        If (notAllSitesAssigned) Then
            ' The warning gets the total and the difference between the total and the rows
            ' returned. If totalRows is 40 and the table holds 35 rows, the values are 40 and 5.
            report.CommunicationBusWarning.Value = String.Format(Utils.GetResource("CommunicationBusWarning"), totalRows, totalRows - dt.Rows.Count)
        End If

        SetReport(report)
    End Sub
#Region "Best Guest Reports Overload constructors"
    ''' <summary>
    ''' Best Available Guest Ranges Report
    ''' </summary>
    ' best available guests
    Public Sub New(ByVal dt As DataTable, ByVal siteName As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim report As New BestAvailableGuestRanges

        ' This overload and the next are told apart only by the order of site name and table.
        ' Swapping the arguments selects the other guest-ranges report.
        report.SiteName.Value = siteName
        report.DataSource = dt


        SetReport(report)
    End Sub

    Public Sub New(ByVal siteName As String, ByVal dt As DataTable)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Dim report As New BestUsedGuestRanges

        report.SiteName.Value = siteName
        report.DataSource = dt


        SetReport(report)
    End Sub


#End Region

#End Region
    ''' <summary>
    ''' Generates Best Door Access Report
    ''' </summary>
    ''' <param name="reportSite">Site where the doors are located</param>
    ''' <param name="bestDoorIDs">Selected BEST doors</param>
    Public Sub New(ByVal reportSite As Site, ByVal bestDoorIDs As List(Of Guid))
        InitializeComponent()
        ' Doors drive the report and the People table is passed as a property for the report to
        ' match.
        Dim ds As DataSet = CreateReport.BestDoorAccess(reportSite.ID, bestDoorIDs)
        If ds Is Nothing Then Exit Sub
        Dim report As New BestDoorAccess
        report.SiteName.Value = reportSite.Name
        report.DataSource = ds.Tables("BestDoors")
        report.PeopleDataTable = ds.Tables("People")
        SetReport(report)
    End Sub
    Public Sub New(ByVal reportSite As Site, ByVal bestDoors As DataTable)
        InitializeComponent()
        ' The caller's door table becomes the data source unchanged. The query result supplies
        ' only the people table, and a Nothing result means no report.
        Dim dt As DataTable = CreateReport.BestGuestDoorAccess(reportSite.ID, bestDoors)
        If dt Is Nothing Then Exit Sub
        Dim report As New BestGuestDoorAccess
        report.SiteName.Value = reportSite.Name
        report.DataSource = bestDoors
        report.PeopleDataTable = dt
        SetReport(report)
    End Sub
    Public Sub New(ByVal doorName As String, ByVal doorGroupName As String, ByVal siteName As String, ByVal bestDoorID As Guid)
        InitializeComponent()
        ' Credentials come from a single door's identifier; the names passed in are display text
        ' only.
        Dim dt As DataTable = CreateReport.BestAvailableGuestCredentials(bestDoorID)
        If dt Is Nothing Then Exit Sub
        Dim report As New BestAvailableGuestCredentials
        report.DoorName.Value = doorName
        report.DoorGroupName.Value = doorGroupName
        report.SiteName.Value = siteName
        report.DataSource = dt
        SetReport(report)
    End Sub

    Public Sub New(ByVal reportSite As Site)
        InitializeComponent()
        ' No table means no report.
        Dim dt As DataTable = CreateReport.BestDoorCredentialAssignment(reportSite.ID)
        If dt Is Nothing Then Exit Sub
        Dim report As New BestDoorCredentialAssignment
        report.DataSource = dt
        report.SiteName.Value = reportSite.Name

        SetReport(report)
    End Sub

    ''' <summary>
    ''' Generates Best Credential History report
    ''' </summary>
    ''' <param name="bestNumber">BEST Credential number</param>
    ''' <param name="siteID">Site ID of the BEST credential</param>
    ''' <param name="siteName">Site Name of the BEST credential</param>
    Public Sub New(ByVal bestNumber As Integer, ByVal siteID As Guid, ByVal siteName As String)
        InitializeComponent()
        Dim dt As DataTable = CreateReport.BestCredentialHistory(bestNumber, siteID)
        If dt Is Nothing Then Exit Sub
        Dim report As New BestCredentialHistory
        report.DataSource = dt
        ' Both header lines combine a localized label, a colon and two spaces, then the value.
        report.SiteName.Value = String.Format("{0}:  {1}", Utils.GetResource("Site"), siteName)
        report.BestCredential.Value = String.Format("{0}:  {1}", Utils.GetResource("BestCredential"), bestNumber)
        SetReport(report)
    End Sub
    ''' <summary>
    ''' Generates Enhanced Lockdown report
    ''' </summary>
    ''' <param name="reportLockdown">Selected Lockdown</param>
    Public Sub New(ByVal reportLockdown As Lockdown)
        InitializeComponent()
        Dim ds As DataSet = CreateReport.EnhancedLockdown(reportLockdown.ID)
        If ds Is Nothing Then Exit Sub

        Dim report As New EnhancedLockdown
        report.DataSource = ds.Tables("Lockdown")
        report.LockdownName.Value = reportLockdown.Name
        report.Code.Value = reportLockdown.Code
        ' Only whether a password exists is shown, as one of two localized messages; its value
        ' never reaches the report.
        If reportLockdown.Password Is Nothing Then
            report.Password.Value = Utils.GetResource("PasswordIsNotSet")
        Else
            report.Password.Value = Utils.GetResource("PasswordIsSet")
        End If
        report.Description.Value = reportLockdown.Description
        report.Active.Value = LocalizationFunctions.ActiveInactive(reportLockdown.Active)
        ' The site, panel, door and schedule tables are bound to table items inside the report
        ' rather than to subreports.
        report.SiteTable.DataSource = ds.Tables("Site")
        report.PanelTable.DataSource = ds.Tables("Panel")
        report.EPlexDoorTable.DataSource = ds.Tables("EPlexDoor")
        report.ScheduleTable.DataSource = ds.Tables("Schedule")
        SetReport(report)
    End Sub
    ''' <summary>
    ''' Set report view mode and source.
    ''' </summary>
    Private Sub SetReport(ByVal report As Object)
        ' Every overload calls this last, after the document is fully configured. The viewer is
        ' switched to print preview and given a fresh InstanceReportSource that wraps the passed
        ' document.
        ReportPreviewer.ViewMode = Telerik.ReportViewer.Wpf.ViewMode.PrintPreview
        ReportPreviewer.ReportSource = New InstanceReportSource() With {.ReportDocument = report}
    End Sub


End Class
