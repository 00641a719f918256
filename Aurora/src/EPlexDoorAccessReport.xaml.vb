Imports System.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.ResourceTools

Public Class EPlexDoorAccessReport
    Dim ReportEPlexDoors As New List(Of EPlexDoor)

    Private Sub EPlexDoorAccessReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        SiteComboBox.SelectedIndex = 0
        ' Also called directly, because setting an index that is already 0 raises no
        ' SelectionChanged.
        PopulateEPlexGridView()
        RunReportButton.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        PopulateEPlexGridView()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        'If valvivio isn't connected to the db, show an error message and return before trying to run the report
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        'if the user isn't allowed to run reports then notify them and exit
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Groups") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport"), Me.Title), Me.Title)
            Exit Sub
        End If

        'get selected site
        Dim selectedSite As Site = SiteComboBox.SelectedItem

        'if no site is selected - return
        If selectedSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Exit Sub
        End If

        If EPlexGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectDoor"), Me.Title)
            Exit Sub
        End If

        ' ShowDialog blocks until the viewer closes, so a connection lost while the report runs
        ' still lands in the catch below.
        Try
            Dim SelectedEntities As List(Of Guid) = New List(Of Guid)
            Dim SelectAll As Boolean = False

            ' All EPlex Commands should be included if Header Checkbox is checked else we only want the selected ones
            If EPlexGridView.SelectedItems.Count = EPlexGridView.Items.Count Then
                ' When every row is selected the ID list stays empty, and SelectAll alone tells
                ' the viewer to include all doors, including any not listed by ID.
                SelectAll = True
            Else
                'select guids
                For Each Item As DataRowView In EPlexGridView.SelectedItems
                    ' Each selected row contributes its ID column as a Guid.
                    SelectedEntities.Add(Item("ID"))
                Next
            End If

            Dim WindowViewer As New ValvivioDialogWindow
            WindowViewer.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer")
            WindowViewer.Content = New ReportViewerPage(selectedSite, SelectedEntities, SelectAll)
            WindowViewer.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            WindowViewer.WindowState = System.Windows.WindowState.Maximized
            WindowViewer.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            'display error message if connection to the db has been lost because we won't have been able to run the report
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub PopulateEPlexGridView()
        ' The combo box is connected before the grid, so this can run while the grid field is
        ' still Nothing.
        If SiteComboBox.SelectedItem Is Nothing OrElse EPlexGridView Is Nothing Then
            Exit Sub
        End If
        ' Cleared first so the previous site's doors never stay showing if the load below fails.
        EPlexGridView.ItemsSource = Nothing

        'get selected site
        Dim selectedSite As Site = SiteComboBox.SelectedItem

        'if no site is selected - return
        If selectedSite Is Nothing Then
            Exit Sub
        End If

        'Show wait cursor
        Using busyCursor As New WaitCursor()
            EPlexGridView.ItemsSource = CreateReport.GetEPlexDoors(selectedSite)
        End Using
    End Sub

End Class
