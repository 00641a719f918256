Imports System.ComponentModel.DataAnnotations
Imports BaseClassLibrary.CreateReport
Imports System.Resources
Imports BaseClassLibrary.Cardholder
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for CredentialUnusedSinceReportPage.xaml
''' </summary>
Partial Public Class CredentialUnusedSinceReportPage
    Inherits Page

    ' This report datatable will store the report as a datatable. It lives even after the search page is closed and we can be passed to
    ' The report viewer for rendering.
    Private dt As DataTable

    ' These variables store the report site name and period information so that we can pass to the report viewer
    Private reportSiteNames As String
    Private reportPeriod As Integer

    Private Sub CredentialUnusedSinceReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ClearSearchCriteria()
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' The grid is emptied before any check, so a failed, empty or refused search never leaves old
    ''' rows behind. RunReportButton relies on the grid count and would otherwise open the viewer
    ''' with a newer dt than the rows shown.
    ''' </summary>
    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        ' Clear this whenever the user clicks search
        PeopleGridView.ItemsSource = Nothing

        ' We cannot connect to the DB. Inform the user and return without changing anything from the last run
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        ' Both roles are required. Missing either one stops the search before any site or period
        ' check.
        If Not TryCast((Thread.CurrentPrincipal), ValvivioPrincipal).IsInRole("CanRunReports") OrElse
                Not TryCast((Thread.CurrentPrincipal), ValvivioPrincipal).IsInRole("View-Credentials") Then
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ' Site Selection
                If SiteGridView.SelectedItems.Count = 0 Then
                    MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                ' Period Selection
                If ReportPeriodComboBox.SelectedIndex < 0 Then
                    MessageBox.Show(Utils.GetResource("PleaseSelectReportPeriod"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If

                Dim siteIDs As New List(Of Guid)
                ' This is rebuilt on every search. The loop adds ", " after each name and the last
                ' pair is trimmed, so "North, South, " becomes "North, South".
                reportSiteNames = String.Empty

                ' Get a list of selected SiteIDs for the database retrieval
                For Each selectedSite As Site In SiteGridView.SelectedItems
                    siteIDs.Add(selectedSite.ID)
                    reportSiteNames &= selectedSite.Name & ", "
                Next

                ' Need to strip the last two  ", "
                If reportSiteNames.Length > 0 Then reportSiteNames = reportSiteNames.Substring(0, reportSiteNames.Length - 2)

                ' Get the selected period
                reportPeriod = ReportPeriodComboBox.SelectedValue.Tag

                ' dt is replaced even when the result is Nothing or empty. The grid is only bound
                ' when there are rows, so the viewer never opens with an empty table.
                dt = CreateReport.CredentialUnusedSince(siteIDs, reportPeriod, ShowPhotosCheckBox.IsChecked.Value)
                If dt Is Nothing Then Return

                If dt.Rows.Count = 0 Then
                    MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("NoCredentialsFoundWithinSelectedReportPeriod", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Information)
                    Return
                Else
                    PeopleGridView.ItemsSource = dt.DefaultView
                End If

            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            End Try

        End If
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        ClearSearchCriteria()
    End Sub

    ''' <summary>
    ''' This resets the criteria to all sites, the first period and no photos. dt and the stored
    ''' names are kept, but the cleared grid stops the viewer from opening until the next search.
    ''' </summary>
    Private Sub ClearSearchCriteria()
        SiteGridView.SelectAll()
        PeopleGridView.ItemsSource = Nothing
        ShowPhotosCheckBox.IsChecked = False
        ReportPeriodComboBox.SelectedIndex = 0
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        Try
            ' Check to see if there is anything in the grid
            If PeopleGridView.Items.Count = 0 Then
                MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("NoCredentialsFoundWithinSelectedReportPeriod", Nothing)), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ' No errors. Launch the report viewer
                Dim rvdw As New ValvivioDialogWindow With {
                    .Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                        .Content = New ReportViewerPage(dt, reportSiteNames, reportPeriod),
                        .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                        .WindowState = WindowState.Maximized
                        }
                ' This blocks until the viewer window is closed.
                rvdw.ShowDialog()
            End If

        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
