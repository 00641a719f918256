' Lists the BEST guest ranges used at the chosen site and shows all of them in a report. The
' loaded handler and SiteComboBox_SelectionChanged both call GetBestUsedGuestRanges, which fetches
' by site ID into the ReportDataTable field and binds the grid to it. RunReportButton_Click checks
' roles and site, then hands that same table, with every row, to a maximized modal report viewer.
#Region " Imports "

Imports Telerik.Windows.Controls

#End Region

Public Class BestUsedGuestRangesReport

    ''' <summary>
    ''' Holds the last fetched table; it is reassigned only after a fetch returns, so it is not
    ''' cleared along with the grid.
    ''' </summary>
    Private ReportDataTable As DataTable

#Region " Constructor / Load "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub BestUsedGuestRangesReport_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Select first Site.
        SiteComboBox.SelectedIndex = 0

        ' Get BEST used Guest Ranges.
        GetBestUsedGuestRanges()

        ' Set Focus.
        RunReportButton.Focus()

    End Sub

#End Region

#Region " SiteComboBox "

    Private Sub SiteComboBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged

        ' Get BEST used Guest Ranges.
        GetBestUsedGuestRanges()

    End Sub

#End Region

#Region " GetBestUsedGuestRanges "

    Private Sub GetBestUsedGuestRanges()

        ' Check.
        If (SiteComboBox.SelectedItem Is Nothing) OrElse (ReportGridView Is Nothing) Then Exit Sub

        ' Clear.
        ReportGridView.ItemsSource = Nothing

        ' Get Site.
        Dim Site As Site = CType(SiteComboBox.SelectedItem, Site)

        ' Check.
        If Site Is Nothing Then Exit Sub

        ' Wait Cursor.
        Using New WaitCursor

            ' Get BEST used Guest Ranges.
            ReportDataTable = CreateReport.GetBestUsedGuestRanges(Site.ID)

            ' Set Items Source.
            ReportGridView.ItemsSource = ReportDataTable

        End Using


    End Sub

#End Region

#Region " RunReportButton_Click "

    Private Sub RunReportButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        ' Check permissions.
        If Not ValvivioPrincipal.IsInAllRoles(New String() {"CanRunReports", "View-Hardware"}) Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        ' Get Site.
        Dim Site As Site = CType(SiteComboBox.SelectedItem, Site)

        ' Check.
        If Site Is Nothing Then Exit Sub

        Try

            ' Create Report Window.
            Dim ReportViewerWindow As New ValvivioDialogWindow
            ReportViewerWindow.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))

            ' Display Report Page.
            ReportViewerWindow.Content = New ReportViewerPage(Site.Name, ReportDataTable)
            ReportViewerWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ReportViewerWindow.WindowState = Windows.WindowState.Maximized
            ReportViewerWindow.ShowDialog()

        Catch ex As Exception
            ' Any exception is shown and logged under a fixed report name, not only a lost
            ' connection.
            HelperFunctions.DisplayExceptionMessageLogError("BEST Used Guest Ranges Report", ex.Message, Me.Title, ex)
        End Try

    End Sub

#End Region

End Class
