' Lets the user pick a site, lists that site's doors in a grid, and opens a maximized report
' viewer for the chosen door. Loading the page and every site change call GetBestDoors, which
' clears the grid, refills it from CreateReport.GetBestDoors and keeps the row count in
' ReportBestDoorNumber. The run button checks the connection, roles, site and grid selection in
' that order, then builds a ReportViewerPage from the selected row.
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class BestAvailableGuestCredentialsReport
    ''' <summary>
    ''' Row count of the last door query; it is reset to 0 whenever the grid is cleared, so it stays
    ''' 0 if the query throws.
    ''' </summary>
    Private ReportBestDoorNumber As Integer

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub BestAvailableGuestCredentialsReport_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Setting the index raises SelectionChanged, and so GetBestDoors, only when the index
        ' actually changes; the direct call after it fills the grid even if index 0 was already
        ' selected.
        SiteComboBox.SelectedIndex = 0
        GetBestDoors()
        RunReportButton.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles SiteComboBox.SelectionChanged
        GetBestDoors()
    End Sub

    Private Sub GetBestDoors()
        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        If BestDoorGridView Is Nothing Then
            Return
        End If

        ReportBestDoorNumber = 0

        ' Old rows are detached before the query, so a failed query leaves an empty grid rather
        ' than another site's rows.
        BestDoorGridView.ItemsSource = Nothing
        Dim selectedSite As Site = CType(SiteComboBox.SelectedItem, Site)

        If selectedSite Is Nothing Then
            Return
        End If

        Using New WaitCursor()
            Dim returnDataTable As DataTable = CreateReport.GetBestDoors(selectedSite, "BestAvailableGuestCredentialsReport")

            BestDoorGridView.ItemsSource = returnDataTable
            ReportBestDoorNumber = returnDataTable.Rows.Count
        End Using
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        ' The denial text is a localized format string whose placeholder receives the window
        ' title.
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Hardware") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return
        End If

        Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)
        If selectedSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return
        End If

        If BestDoorGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectBestDoor"), Title)
            Return
        End If

        Try
            ' SelectedItem is indexed by column name, so the rows must carry ID, Name and
            ' BestDoorGroupName columns; ID must hold a Guid or the cast throws.
            Dim doorID As Guid = CType(BestDoorGridView.SelectedItem("ID"), Guid)

            Dim reportViewerWindow As New ValvivioDialogWindow
            reportViewerWindow.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            reportViewerWindow.Content = New ReportViewerPage(CStr(BestDoorGridView.SelectedItem("Name")), CStr(BestDoorGridView.SelectedItem("BestDoorGroupName")), selectedSite.DisplayName, doorID)
            reportViewerWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportViewerWindow.WindowState = WindowState.Maximized
            ' ShowDialog blocks until the viewer closes; only a lost database connection is caught
            ' here, and any other exception leaves this handler.
            reportViewerWindow.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub
End Class
