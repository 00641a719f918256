Imports System.IO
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
    ''' Runs the current report over the dates shown and shows it in the report viewer.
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

        Try
            Dim report As TransactionReportGenerator
            Using New WaitCursor
                report = CurrentReport.MakeReport(ReportFromDate, ReportToDate)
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

    ''' <summary>
    ''' Writes the current report's transactions over the dates shown to a CSV file in a folder
    ''' named after the page under Documents, and opens it.
    ''' </summary>
    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return
        End If

        If CurrentReport Is Nothing Then
            ReportComboBox.IsDropDownOpen = True
            Return
        End If

        Try
            Dim transactions As DataTable
            Using New WaitCursor
                transactions = CurrentReport.MakeExport(ReportFromDate, ReportToDate)
            End Using

            Try
                Dim directoryPath As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Title)
                If Not Directory.Exists(directoryPath) Then Directory.CreateDirectory(directoryPath)
                Dim filename As String = String.Format("{0} {1} {2} {3} {4} {5}.csv", directoryPath, Title, GetResource("RunOn", Nothing),
                                                       Now.ToString("yyyy-MM-dd"), GetResource("at", Nothing), Now.ToString("HH mm"))
                Using writer As New StreamWriter(filename)
                    DataTableWriter.WriteDataTable(transactions, writer, True)
                End Using
                Process.Start(filename)
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessage(GetResource("ErrorDuringReportExport", Nothing), Title, ex)
            End Try

        Catch ex As SecurityException
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Title), Title)

        Catch ex As ArgumentException
            HelperFunctions.DisplayErrorMessage(ex.Message, Title)

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        End Try
    End Sub

    ''' <summary>The report's first moment: the From picker's date with the From time picker's time.</summary>
    Private ReadOnly Property ReportFromDate As Date
        Get
            Return FromDateTime.SelectedDate.GetValueOrDefault(Today) + FromTime.SelectedTime.GetValueOrDefault(TimeSpan.Zero)
        End Get
    End Property

    ''' <summary>The report's last moment: the To picker's date with the To time picker's time.</summary>
    Private ReadOnly Property ReportToDate As Date
        Get
            Return ToDateTime.SelectedDate.GetValueOrDefault(Today) + ToTime.SelectedTime.GetValueOrDefault(New TimeSpan(23, 59, 59))
        End Get
    End Property

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed once the current report is saved or its changes are dropped.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

End Class
