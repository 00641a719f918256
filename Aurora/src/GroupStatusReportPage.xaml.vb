' Runs a group status report after a series of guard checks, and opens the first button with
' keyboard focus when the page loads. A click checks the database connection, then the reporting
' roles, then that at least one site is selected. Any failed check shows a localized error and
' stops. Otherwise it collects the selected sites' IDs and names and, when the settings box is
' ticked, builds a text summary of the chosen options. It then opens a maximized modal dialog
' hosting ReportViewerPage with those values.
Imports System.Text
Imports System.Windows
Imports Telerik.Windows.Controls

Public Class GroupStatusReportPage

    Private Sub GroupStatusReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' This runs before the role and selection checks, so a dropped connection gets its own
        ' message rather than being reported as a permission or selection error.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' Either role is enough; the user is refused only when holding neither. The current
        ' principal must be a ValvivioPrincipal, or TryCast yields Nothing and IsInRole throws.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' With no site selected the click ends here, so the report is never built for an empty
        ' site list.
        If SiteGridView.SelectedItems.Count = 0 Then
            MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            Dim siteIds As New List(Of Guid)
            Dim siteNames As New List(Of String)
            ' Each selected item is cast to Site, and the ID and name lists are filled in the same
            ' order, so they stay index-aligned.
            For Each site As Site In SiteGridView.SelectedItems
                siteIds.Add(site.ID)
                siteNames.Add(site.Name)
            Next

            'Get report settings
            Dim reportSettingStringBuilder As New StringBuilder

            ' IsChecked is a nullable Boolean, and an unset value counts as False here, so the
            ' settings text stays empty unless the box is ticked.
            If IncludeReportSettingsCheckBox.IsChecked Then
                ' For example, selecting two sites named North and South gives a first line like
                ' "Sites: North, South", with the label localized.
                reportSettingStringBuilder.AppendLine(String.Format("{0}: {1}", Utils.GetResource("Sites"), String.Join(", ", siteNames)))

                reportSettingStringBuilder.Append(String.Format("{0}: ", ResourceTools.LocalizationExtension.GetResource("ShowInactiveGroups", Nothing)))
                ' GetValueOrDefault makes an unset check state read as not selected, so each
                ' option line always ends with one of the two localized words.
                If ShowInactiveGroups.IsChecked.GetValueOrDefault Then
                    reportSettingStringBuilder.AppendLine(Utils.GetResource("Selected"))
                Else
                    reportSettingStringBuilder.AppendLine(Utils.GetResource("NotSelected"))
                End If

                reportSettingStringBuilder.Append(String.Format("{0}: ", ResourceTools.LocalizationExtension.GetResource("IncludeGraph", Nothing)))
                If IncludeGraph.IsChecked.GetValueOrDefault Then
                    reportSettingStringBuilder.AppendLine(Utils.GetResource("Selected"))
                Else
                    reportSettingStringBuilder.AppendLine(Utils.GetResource("NotSelected"))
                End If
            End If

            ' The result is an empty string when settings are not included.
            Dim reportSettingsString As String = reportSettingStringBuilder.ToString

            Dim dialog = New ValvivioDialogWindow With {
                .Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing),
                .Content = New ReportViewerPage(siteIds, ShowInactiveGroups.IsChecked, IncludeGraph.IsChecked, IncludeReportSettingsCheckBox.IsChecked, reportSettingsString),
                .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                .WindowState = WindowState.Maximized
            }
            ' ShowDialog blocks until the viewer closes, and it sits inside the Try. A
            ' connection-lost exception thrown while the viewer is built or while the dialog is
            ' open is therefore reported by the Catch below.
            dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
End Class
