Imports System.Windows.Controls
Imports Telerik.Windows.Controls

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

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed once the current report is saved or its changes are dropped.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

End Class
