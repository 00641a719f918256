' Shows guest-range rows for the selected site in a grid and hands that same table to a maximized
' report viewer. GetBestAvailableGuestRanges runs on load and on each site change, clearing the
' grid and ReportDataTable before querying by site ID. The run button reuses the cached table
' rather than querying again.
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class BestAvailableGuestRangesReport
    ''' <summary>
    ''' Last table loaded for the current site; it is Nothing from the start of a reload until the
    ''' query returns, so a failed query leaves Nothing for the run button to pass on.
    ''' </summary>
    Private ReportDataTable As DataTable
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub BestAvailableGuestRangesReport_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Index 0 may already raise SelectionChanged and load the site; the direct call covers the
        ' case where the index did not change.
        SiteComboBox.SelectedIndex = 0
        GetBestAvailableGuestRanges()
        RunReportButton.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) _
        Handles SiteComboBox.SelectionChanged
        GetBestAvailableGuestRanges()
    End Sub

    Private Sub GetBestAvailableGuestRanges()
        If SiteComboBox.SelectedItem Is Nothing Then
            Return
        End If

        If ReportGridView Is Nothing Then
            Return
        End If

        ReportGridView.ItemsSource = Nothing
        ReportDataTable = Nothing
        Dim selectedSite As Site = CType(SiteComboBox.SelectedItem, Site)

        If selectedSite Is Nothing Then
            Return
        End If

        Using New WaitCursor()
            ReportDataTable = CreateReport.GetBestAvailableGuestRanges(selectedSite.ID)

            ReportGridView.ItemsSource = ReportDataTable
        End Using
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Only the role check shows a message; with no site selected the click returns silently.
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Hardware") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
        Else
            Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)
            If selectedSite Is Nothing Then
                Return
            End If
            Try
                Dim reportViewerWindow As New ValvivioDialogWindow
                reportViewerWindow.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
                ' Passes the cached table and the site's Name, not its DisplayName, to the viewer.
                reportViewerWindow.Content = New ReportViewerPage(ReportDataTable, selectedSite.Name)
                reportViewerWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                reportViewerWindow.WindowState = WindowState.Maximized
                reportViewerWindow.ShowDialog()
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessageLogError("BEST Available Guest Ranges Report", ex.Message, Title, ex)
            End Try
        End If
    End Sub
End Class
