' Lists the BEST doors of the chosen site in a grid, reloading whenever the site changes, and
' opens a report on only the doors the user picks. The loaded handler and
' SiteComboBox_SelectionChanged both call GetBestDoors, which refills the BestDoorDataTable field
' and binds the grid to it. RunReportButton_Click checks the database connection, roles, site and
' door selection in that order. It then copies the selected rows into a table with the same
' columns and shows it in a maximized modal report viewer.
#Region " Imports "

Imports Valvivio.DAL.DbExtensions
Imports Telerik.Windows.Controls

#End Region

Public Class BestGuestDoorAccessReport

    ''' <summary>
    ''' Door table for the current site, replaced on each site change; the run handler clones its
    ''' columns, so the report table always has the grid source's schema.
    ''' </summary>
    Private BestDoorDataTable As DataTable

#Region " Constructor / Load "

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Private Sub BestGuestDoorAccessReport_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Select first Site.
        SiteComboBox.SelectedIndex = 0

        ' Get BEST Doors.
        GetBestDoors()

        ' Set Focus.
        RunReportButton.Focus()

    End Sub

#End Region

#Region " SiteComboBox "

    Private Sub SiteComboBox_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged

        ' Get BEST Doors.
        GetBestDoors()

    End Sub

#End Region

#Region " GetBestDoors "

    Private Sub GetBestDoors()

        ' Check.
        If (SiteComboBox.SelectedItem Is Nothing) OrElse (BestDoorGridView Is Nothing) Then Exit Sub

        ' Clear.
        BestDoorDataTable = Nothing
        ' Both are cleared before fetching, so a failed fetch leaves an empty grid rather than the
        ' previous site's doors.
        BestDoorGridView.ItemsSource = Nothing

        ' Get Site.
        Dim Site As Site = CType(SiteComboBox.SelectedItem, Site)

        ' Check.
        If Site Is Nothing Then Exit Sub

        ' Wait Cursor.
        Using New WaitCursor

            ' Get BEST Doors.
            BestDoorDataTable = CreateReport.GetBestDoors(Site, "BestGuestDoorAccessReport")

            ' Set Items Source.
            BestDoorGridView.ItemsSource = BestDoorDataTable

        End Using


    End Sub

#End Region

#Region " RunReportButton_Click "

    Private Sub RunReportButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        ' Check Database Connection.
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        ' Check permissions.
        If Not ValvivioPrincipal.IsInAllRoles(New String() {"CanRunReports", "View-People", "View-Groups"}) Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)
            Exit Sub
        End If

        ' Get Site.
        Dim Site As Site = CType(SiteComboBox.SelectedItem, Site)

        ' Check.
        If Site Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Exit Sub
        End If

        ' Check Doors.
        If BestDoorGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectBestDoor"), Title)
            Exit Sub
        End If

        Try

            ' Create Selected Data Table.
            Dim ReportDataTable As DataTable = BestDoorDataTable.Clone

            ' Items are DataRowView because the grid is bound to a DataTable; .Row reaches the
            ' underlying row to import.
            For Each SelectedBestDoorRow As DataRowView In BestDoorGridView.SelectedItems
                ReportDataTable.ImportRow(SelectedBestDoorRow.Row)
            Next

            ' Create Report ViewerWindow.
            Dim ReportViewerWindow As New ValvivioDialogWindow
            ReportViewerWindow.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))

            ' Display Report Page.
            ReportViewerWindow.Content = New ReportViewerPage(Site, ReportDataTable)
            ReportViewerWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ReportViewerWindow.WindowState = Windows.WindowState.Maximized
            ReportViewerWindow.ShowDialog()

        Catch ValvivioDatabaseConnectionLostEx As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

#End Region

End Class
