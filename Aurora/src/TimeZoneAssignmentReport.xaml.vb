' Lets the user pick a site and exactly one of its time zones, then opens a maximized modal report
' viewer for that choice. On load, the first site is selected with IsLoading raised so the
' SelectionChanged handler skips its refresh, and the Loaded handler then refreshes once itself.
' Later site changes refresh through that handler. GetReportSite reloads the site's report time
' zone data and makes the site the page's DataContext. Running the report checks connectivity,
' roles, site and a single selected zone in that order, stopping at the first failure with a
' message.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class TimeZoneAssignmentReport

    ''' <summary>
    ''' True only while the Loaded handler sets the site, so SiteComboBox_SelectionChanged ignores
    ''' the change this causes instead of refreshing twice.
    ''' </summary>
    Private IsLoading As Boolean

    Private Sub TimeZoneAssignmentReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        IsLoading = True
        SiteComboBox.SelectedIndex = 0
        ' Clear time zone selections done by the framework, when the site assignment is set programatically.
        TimeZoneGridView.SelectedItems.Clear()
        IsLoading = False
        ' Get the report info
        GetReportSite()
        SiteComboBox.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged

        ' Supressed change triggered by the loaded event
        If IsLoading = True Then
            Return
        Else
            GetReportSite()
        End If
    End Sub

    Private Sub GetReportSite()

        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        Dim ReportSite As Site = SiteComboBox.SelectedItem
        If ReportSite Is Nothing Then
            Return
        End If

        ' Report data is loaded before the site becomes the DataContext, so the page binds to the
        ' refreshed time zones.
        ReportSite.TimeZones.GetTimeZonesForReport()
        DataContext = ReportSite

    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        If DbExtensions.DatabaseState.CanConnect = False Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage() : Return
        End If

        ' Both roles are required; lacking either one stops the run with the report title in the
        ' message.
        If ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-TimeZones") = False Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Title)
            Return
        End If

        Dim ReportSite As Site = SiteComboBox.SelectedItem
        If ReportSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Return
        End If

        ' No selection and more than one selected row show the same message, so exactly one row is
        ' required.
        If TimeZoneGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectTimeZone"), Me.Title)
            Return
        Else
            If TimeZoneGridView.SelectedItems.Count > 1 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectTimeZone"), Me.Title)
                Return
            End If
        End If

        Dim ReportTimeZone As TimeZone = Nothing
        Dim HasFirstPersonIn As Boolean = False

        ' Exactly one row is selected here, so this loop runs once and takes that row's time zone
        ' and first-person-in flag.
        For Each ZoneRow As TimeZoneSettingsBySite In TimeZoneGridView.SelectedItems

            ReportTimeZone = ZoneRow.TimeZone
            HasFirstPersonIn = ZoneRow.HasFirstPersonIn

        Next

        Try

            Dim ReportViewerWindow As New ValvivioDialogWindow

            ReportViewerWindow.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            ReportViewerWindow.Content = New ReportViewerPage(ReportSite, ReportTimeZone, HasFirstPersonIn)
            ReportViewerWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            ReportViewerWindow.WindowState = WindowState.Maximized


            ReportViewerWindow.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException

            ' A lost connection while building or showing the viewer ends in the connection
            ' failure message rather than an unhandled exception.
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return

        End Try

    End Sub

End Class
