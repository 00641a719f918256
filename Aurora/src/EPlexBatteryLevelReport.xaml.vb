' Lets the user choose a site and some of its live E-Plex doors, then opens a report on them.
' Loading the window selects the first site and fills the door grid, and each site change refills
' it through CreateReport.GetEPlexLiveDoors. The run button checks the database connection, the
' two roles, the chosen site and at least one selected door, then shows a maximized modal window
' hosting ReportViewerPage.
Imports Valvivio.DAL
Imports Telerik.Windows.Controls

Public Class EPlexBatteryLevelReport

    Private Sub EPlexDoorAccessReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Changing the index raises SelectionChanged, which fills the grid; the direct call below
        ' still fills it if the index was already 0.
        SiteComboBox.SelectedIndex = 0
        PopulateEPlexGridView()
        RunReportButton.Focus()

    End Sub

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        PopulateEPlexGridView()
    End Sub

    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return
        End If

        ' The user must hold both roles.
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Groups") Then
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return
        End If

        Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)
        If selectedSite Is Nothing Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return
        End If

        If EPlexGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectDoor"), Title)
            Return
        End If

        Try
            Dim DoorIDList As New List(Of Guid)
            Dim allDoorsChecked = False
            ' With every row selected, DoorIDList stays empty and only the flag is passed: 5 of 5
            ' rows gives an empty list and True, while 3 of 5 gives three IDs and False.
            If EPlexGridView.SelectedItems.Count = EPlexGridView.Items.Count Then
                allDoorsChecked = True
            Else
                ' Grid rows are DataRowViews whose "ID" column must hold a Guid, or the cast throws.
                For Each selectedDoor As DataRowView In EPlexGridView.SelectedItems
                    DoorIDList.Add(CType(selectedDoor("ID"), Guid))
                Next
            End If
            Dim reportViewer As New ValvivioDialogWindow
            reportViewer.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            reportViewer.Content = New ReportViewerPage(DoorIDList, allDoorsChecked, selectedSite)
            reportViewer.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            reportViewer.WindowState = System.Windows.WindowState.Maximized
            reportViewer.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try

    End Sub

#Region "Populate UI"

    Private Sub PopulateEPlexGridView()

        ' The grid can still be Nothing if the combo box fires during XAML loading.
        If SiteComboBox.SelectedItem Is Nothing OrElse EPlexGridView Is Nothing Then
            Return
        End If

        ' Clearing first leaves the grid blank, not showing the previous site's doors, if the
        ' lookup throws.
        EPlexGridView.ItemsSource = Nothing

        Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)

        If selectedSite Is Nothing Then
            Return
        End If

        Using New WaitCursor
            EPlexGridView.ItemsSource = CreateReport.GetEPlexLiveDoors(selectedSite)
        End Using

    End Sub

#End Region

End Class
