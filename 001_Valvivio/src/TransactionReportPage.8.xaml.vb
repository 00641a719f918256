Imports System.Security
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class TransactionReportPage
    Inherits Page

    ''' <summary>
    ''' Adds a new report and selects it. Selecting it asks first whether to save the report being
    ''' left (ReportComboBox_SelectionChanged); when the user cancels there, the new report is taken
    ''' out again.
    ''' </summary>
    Private Sub AddReport()
        Dim report As TransactionReport = ApplicationSettings.TransactionReports.Create()

        ReportComboBox.SelectedItem = report

        If ReportComboBox.SelectedItem IsNot report Then
            ApplicationSettings.TransactionReports.Remove(report)
        End If
    End Sub

    ''' <summary>
    ''' Shows CurrentReport: its settings through the bindings of the main group box, its filters as
    ''' the selections of the lists. A new report starts on today's dates.
    ''' </summary>
    Private Sub UpdateUI()
        MainGroupBox.DataContext = CurrentReport
        If CurrentReport Is Nothing Then Return

        If CurrentReport.IsNew AndAlso Not CurrentReport.FromDate.HasValue Then
            ResetReportDates()
        Else
            FromTime.SelectedValue = CurrentReport.FromDate
            ToTime.SelectedValue = CurrentReport.ToDate
        End If

        UpdateSiteGridView()
        UpdateTransactionGridView()
        UpdateCommonOptionalFieldsGridView()
        UpdateCredentialGridView()
        UpdatePanelGridView()
        UpdateDoorGridView()
        UpdateEPlexDoorGridView()
        UpdateBestDoorGridView()
        UpdateAuxiliaryOutputGridView()
        UpdateInputGridView()
        UpdateIOCBGridView()
        UpdateFloorGridView()
        UpdateElevatorCabsGridView()
        UpdatePartitionGridView()
        UpdateAreaGridView()
        UpdateZoneGridView()
        UpdateScheduleGridView()
    End Sub

    ''' <summary>
    ''' Runs the current report over the dates shown (each picker's date with its time picker's
    ''' time) and shows it in the report viewer.
    ''' </summary>
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return
        End If

        If CurrentReport Is Nothing Then
            ReportComboBox.IsDropDownOpen = True
            Return
        End If

        Dim fromDate As Date = FromDateTime.SelectedDate.GetValueOrDefault(Today) + FromTime.SelectedTime.GetValueOrDefault(TimeSpan.Zero)
        Dim toDate As Date = ToDateTime.SelectedDate.GetValueOrDefault(Today) + ToTime.SelectedTime.GetValueOrDefault(New TimeSpan(23, 59, 59))

        Try
            Dim report As TransactionReportGenerator
            Using New WaitCursor
                report = CurrentReport.MakeReport(fromDate, toDate)
            End Using

            Dim reportWindow As New ValvivioDialogWindow()
            reportWindow.Title = GetResource("ValvivioAuroraReportViewer", Nothing)
            reportWindow.Content = New ReportViewerPage(report)
            reportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportWindow.WindowState = WindowState.Maximized
            reportWindow.ShowDialog()

        Catch ex As SecurityException
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Title), Title)

        Catch ex As ArgumentException
            HelperFunctions.DisplayErrorMessage(ex.Message, Title)

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        End Try
    End Sub

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed once the current report is saved or its changes are dropped.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

End Class
