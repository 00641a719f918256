' Code-behind for the site setup report window, which gathers a site and a set of report sections
' and opens a report viewer. On load it preselects the first site and focuses the run button.
' Running the report checks roles, then database connectivity, then that a site is chosen, before
' opening a maximized modal dialog that hosts a ReportViewerPage built from the site ID and every
' section checkbox. The select-all and unselect-all buttons set every checkbox in the options
' list.
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Public Class SiteSetupReport
    Private Sub SiteSetupReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Me.SiteComboBox.SelectedIndex = 0
        Me.RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' The user needs Master or Administrator and also CanRunReports; lacking either one shows
        ' the permission error and nothing runs.
        If (Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator")) OrElse (Not ValvivioPrincipal.PrincipalIsInRole("CanRunReports")) Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
        Else
            ' Connectivity is checked first so an unreachable database never gets a dialog opened.
            If Not DatabaseState.CanConnect Then
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Else
                Try
                    ' DirectCast throws if the selected item is not a Site, and gives Nothing when
                    ' no item is selected.
                    Dim SelectedSite As Site = DirectCast(Me.SiteComboBox.SelectedItem, Site)
                    If SelectedSite Is Nothing Then
                        HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
                        Exit Sub
                    End If

                    Dim rwReportWithOptions As New ValvivioDialogWindow With {
                        .Title = CType(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing), String),
                        .Content = New ReportViewerPage(SelectedSite.ID, UsersCheckBox.IsChecked.Value, PanelsCheckBox.IsChecked.Value, DoorsCheckBox.IsChecked.Value, ReadersCheckBox.IsChecked.Value, AuxiliaryOutputsCheckBox.IsChecked.Value, InputsCheckBox.IsChecked.Value, IOCBInputsCheckBox.IsChecked.Value, IOCBOutputsCheckBox.IsChecked.Value, IOCBRulesCheckBox.IsChecked.Value, GlobalIOsCheckBox.IsChecked.Value, BanksCheckBox.IsChecked.Value, SchedulesCheckBox.IsChecked.Value, DoorSchedulesCheckBox.IsChecked.Value, ReaderSchedulesCheckBox.IsChecked.Value, AuxiliaryOutputSchedulesCheckBox.IsChecked.Value, InputSchedulesCheckBox.IsChecked.Value, IOCBInputSchedulesCheckBox.IsChecked.Value, IOCBOutputSchedulesCheckBox.IsChecked.Value, FloorSchedulesCheckBox.IsChecked.Value, GroupsCheckBox.IsChecked.Value, DoorGALsCheckBox.IsChecked.Value, ElevatorGALsCheckBox.IsChecked.Value, P3sCheckBox.IsChecked.Value, HolidaysCheckBox.IsChecked.Value)
                    }
                    rwReportWithOptions.WindowStartupLocation = WindowStartupLocation.CenterOwner
                    rwReportWithOptions.WindowState = WindowState.Maximized
                    ' ShowDialog blocks until the viewer closes. Only the two exception types
                    ' below are caught here, and the others propagate.
                    rwReportWithOptions.ShowDialog()
                Catch se As System.Security.SecurityException
                    HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
                Catch ex As ValvivioDatabaseConnectionLostException
                    HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
                End Try
            End If
        End If
    End Sub

    Private Sub SelectAllButton_Click(sender As Object, e As RoutedEventArgs) Handles SelectAllButton.Click
        ' Every item in OptionsListView must be a CheckBox, otherwise the cast throws partway
        ' through the loop.
        For Each item In OptionsListView.Items
            DirectCast(item, CheckBox).IsChecked = True
        Next
    End Sub

    Private Sub UnselectAllButton_Click(sender As Object, e As RoutedEventArgs) Handles UnselectAllButton.Click
        For Each item In OptionsListView.Items
            DirectCast(item, CheckBox).IsChecked = False
        Next
    End Sub
End Class
