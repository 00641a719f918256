' Lets the user narrow a list of visitors by site, report type, date range and visit status, and
' then open a report for the people they select. Every filter control's change handler calls
' GetVisitors, which clears the people grid and refills it from CreateReport.GetVisitors. The
' IsLoading flag holds off those reloads while the Loaded handler applies defaults, so one load
' runs after all defaults are set. The run button checks the connection, roles and selection, and
' may downgrade a large detailed report to a list after asking. It then passes the selected person
' IDs and include options to a ReportViewerPage shown in a maximized modal dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.DAL

Public Class VisitorInformationReport

    Inherits Page

    ''' <summary>
    ''' True only while the Loaded handler sets defaults, so the change events raised by those
    ''' assignments do not each query the database.
    ''' </summary>
    Private IsLoading As Boolean

    Private Sub VisitorInformationReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        IsLoading = True

        ' Null checks guard against the page loading before its named controls exist.
        If ReportComboBox IsNot Nothing Then
            ReportComboBox.SelectedIndex = 0
        End If

        If VisitStatusComboBox IsNot Nothing Then
            VisitStatusComboBox.SelectedIndex = 0
        End If

        ResetReportDates()

        IncludeOptionalFields.IsChecked = False
        IncludeCredentials.IsChecked = False
        IncludeVisits.IsChecked = True
        IncludeHistory.IsChecked = False
        IncludePicture.IsChecked = False

        PrintListRadioButton.IsChecked = True

        If SiteGridView IsNot Nothing Then
            SiteGridView.SelectAll()
        End If

        ' Cleared before the single GetVisitors call so that call actually runs with the defaults
        ' now in place.
        IsLoading = False

        GetVisitors()

        RunReportButton.Focus()

    End Sub

    Private Sub SiteGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles SiteGridView.Loaded
        ' Selecting all sites raises SelectionChanged, which reloads visitors unless IsLoading is
        ' still set.
        SiteGridView.SelectAll()
    End Sub

    Private Sub SiteGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub PeopleGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGridView.Loaded
        ' People start unselected, so the user must pick at least one before running a report.
        PeopleGridView.UnselectAll()
    End Sub

    Private Sub NoSiteCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles NoSiteCheckBox.Checked
        GetVisitors()
    End Sub

    Private Sub NoSiteCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles NoSiteCheckBox.Unchecked
        GetVisitors()
    End Sub

    Private Sub ReportComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReportComboBox.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub FromDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FromDate.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub ToDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ToDate.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub VisitStatusComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles VisitStatusComboBox.SelectionChanged
        GetVisitors()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        If Not DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        Try
            ' Both roles are required; missing either stops the run with a localized message that
            ' includes the page title.
            If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People") Then
                DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
                Exit Sub
            End If

            If PeopleGridView.SelectedItems.Count = 0 Then
                DisplayErrorMessage(Utils.GetResource("PleaseSelectPerson"), Title)
                Exit Sub
            End If

            ' For a detailed report over more than 100 people, for example 150, the warning shows
            ' 150. Yes switches to the list report with default includes and continues, No keeps
            ' the detailed report, and Cancel aborts.
            If Me.DetailedReportRadioButton.IsChecked AndAlso (PeopleGridView.SelectedItems.Count > 100) Then

                Dim message = String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("PeopleReportWarning", Nothing)), PeopleGridView.SelectedItems.Count)
                Dim res = System.Windows.MessageBox.Show(
                    message,
                    Title,
                    MessageBoxButton.YesNoCancel,
                    MessageBoxImage.Question)
                If res = MessageBoxResult.Yes Then
                    DetailedReportRadioButton.IsChecked = False
                    IncludeOptionalFields.IsChecked = False
                    IncludeCredentials.IsChecked = False
                    IncludeVisits.IsChecked = True
                    IncludeHistory.IsChecked = False
                    IncludePicture.IsChecked = False
                ElseIf res = MessageBoxResult.Cancel Then
                    Exit Sub
                End If
            End If

            Dim peopleIDs As New List(Of Guid)

            ' Each selected row is a Person, and only its ID is passed on to the viewer.
            For Each item As Person In PeopleGridView.SelectedItems
                peopleIDs.Add(item.ID)
            Next

            Dim dialog As New ValvivioDialogWindow
            dialog.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            ' The options are read after the possible downgrade, so answering Yes produces the
            ' non-detailed report.
            dialog.Content = New ReportViewerPage(peopleIDs, Me.DetailedReportRadioButton.IsChecked.Value, Me.IncludeCredentials.IsChecked.Value, Me.IncludeOptionalFields.IsChecked.Value, Me.IncludeVisits.IsChecked.Value, Me.IncludeHistory.IsChecked.Value, Me.IncludePicture.IsChecked.Value)
            dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            dialog.WindowState = WindowState.Maximized
            ' Blocks until the viewer window is closed.
            dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            ' A connection lost during the checks or while building the viewer ends the run with
            ' the run-fail message.
            DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

    Private Sub ResetReportDates()

        If FromDate Is Nothing OrElse ToDate Is Nothing Then
            Exit Sub
        End If

        ' Both pickers start on the current moment, so the date-range report initially covers just
        ' today.
        FromDate.SelectedValue = Now()
        ToDate.SelectedValue = Now()

    End Sub

    ''' <summary>
    ''' Rebuilds the people grid from the current filters; every filter change handler calls it.
    ''' </summary>
    Private Sub GetVisitors()

        If IsLoading Then
            Exit Sub
        End If

        ' Change events can fire during initialization before these controls are created.
        If ReportComboBox Is Nothing OrElse PeopleGridView Is Nothing Then
            Exit Sub
        End If

        ' Cleared first so any early exit, such as no connection or invalid dates, leaves an empty
        ' grid rather than stale results.
        PeopleGridView.ItemsSource = Nothing

        If Not DatabaseState.CanConnect Then
            DisplayDatabaseNotFoundMessage()
            Exit Sub
        End If

        Dim siteIDs As New List(Of Guid)

        ' With no sites selected the list is empty; the no-site option is passed separately.
        For Each site As Site In SiteGridView.SelectedItems
            siteIDs.Add(site.ID)
        Next

        Try

            Dim people As List(Of Person) = Nothing

            Select Case ReportComboBox.SelectedIndex
                Case 0
                    ' The status combo index is shifted down by one, so its first entry passes -1
                    ' and its second passes 0; this report applies no date filter.
                    people = CreateReport.GetVisitors(siteIDs, NoSiteCheckBox.IsChecked.Value, VisitStatusComboBox.SelectedIndex - 1, False, Nothing, Nothing)
                Case 1 'Visitors that have visited today
                    ' Covers the whole current day, from 00:00:00 to 23:59:59 local time.
                    Dim startDate = New Date(Now.Year, Now.Month, Now.Day, 0, 0, 0)
                    Dim endDate = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
                    people = CreateReport.GetVisitors(siteIDs, NoSiteCheckBox.IsChecked.Value, VisitStatusComboBox.SelectedIndex - 1, True, startDate, endDate)
                Case 2 'Visitors who have visited in the specified date range
                    If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
                        DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Title)
                        Exit Sub
                    ElseIf FromDate.SelectedValue > ToDate.SelectedValue Then
                        DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
                        Exit Sub
                    End If

                    ' Widens the range to whole days: a from value at 14:30 becomes 00:00:00 of
                    ' that day, and the to day ends at 23:59:59.
                    Dim startDate = New Date(FromDate.SelectedDate.Value.Year, FromDate.SelectedDate.Value.Month, FromDate.SelectedDate.Value.Day, 0, 0, 0)
                    Dim endDate = New DateTime(ToDate.SelectedDate.Value.Year, ToDate.SelectedDate.Value.Month, ToDate.SelectedDate.Value.Day, 23, 59, 59)
                    people = CreateReport.GetVisitors(siteIDs, NoSiteCheckBox.IsChecked.Value, VisitStatusComboBox.SelectedIndex - 1, True, startDate, endDate)
                Case Else

            End Select

            ' An empty result still replaces the grid contents below, after the user is told
            ' nothing matched.
            If people.Count = 0 Then
                DisplayInfoMessage(CStr(ResourceTools.LocalizationExtension.GetResource("NoVisitorsFound", Nothing)), Title)
            End If

            PeopleGridView.ItemsSource = people

        Catch ex As ValvivioDatabaseConnectionLostException
            ' A connection lost mid-query reports the database as unavailable and leaves the grid
            ' cleared.
            DisplayDatabaseNotFoundMessage()
        End Try

    End Sub


End Class
