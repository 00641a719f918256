Imports System.Threading
Imports Valvivio.ResourceTools

''' <summary>
''' Deleted people report page (MainWindow's deletedPeopleReportPage): lists the deleted people,
''' optionally deleted within a date range (CreateReport.GetDeletedPeople), and shows the deleted
''' people report of the selected ones in the report viewer.
''' </summary>
Partial Public Class DeletedPeopleReportPage
    Inherits Page

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub DeletedPeopleReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If FromDate.SelectedValue Is Nothing Then FromDate.SelectedValue = Date.Today.AddDays(-7)
        If ToDate.SelectedValue Is Nothing Then ToDate.SelectedValue = Date.Today
        SearchButton.Focus()
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        If Not DatabaseState.CanConnect() Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        Dim criteria As New PersonSearchCriteria() With {.SelectedDates = DateRangeCheckBox.IsChecked.GetValueOrDefault}
        If criteria.SelectedDates Then
            If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseEnterValidDates"), Title)
                Return
            End If
            criteria.StartDate = FromDate.SelectedValue.Value.Date
            criteria.EndDate = ToDate.SelectedValue.Value.Date.AddDays(1).AddSeconds(-1)
        End If

        Try
            Using New WaitCursor
                PeopleGridView.ItemsSource = CreateReport.GetDeletedPeople(criteria)
            End Using
        Catch ex As ArgumentException
            HelperFunctions.DisplayErrorMessage(ex.Message, Title)
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not DatabaseState.CanConnect() Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        ElseIf Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport"), Title), Title)
        ElseIf PeopleGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPerson"), Title)
        Else
            Dim personIDs As List(Of Guid) = PeopleGridView.SelectedItems.Cast(Of Person)().Select(Function(p) p.ID).ToList()
            Try
                Dim DialogWindow As New ValvivioDialogWindow() With {
                    .Title = GetResource("ValvivioAuroraReportViewer"),
                    .Content = New ReportViewerPage(personIDs),
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .WindowState = WindowState.Maximized
                }
                DialogWindow.ShowDialog()
            Catch exConnectionLost As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            End Try
        End If
    End Sub

End Class
