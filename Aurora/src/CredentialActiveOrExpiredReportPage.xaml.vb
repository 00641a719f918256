' Code-behind for a WPF page where the user picks sites and a time window, then opens a maximized
' modal report viewer. On load, every site is selected, the next-7-days option is checked and
' focus moves to the run button, so pressing run right away gives a default report. Clicking run
' checks the database connection, then role membership, then that a site is selected. It then maps
' the checked option to a signed day count and passes that, with the site IDs, to
' ReportViewerPage.
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports System.Windows

Public Class CredentialActiveOrExpiredReportPage

    ''' <summary>
    ''' Sets the defaults so the run button can produce a report without any other input.
    ''' </summary>
    Private Sub CredentialActiveOrExpiredReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        SiteGridView.SelectAll()

        Next7DaysRadioButton.IsChecked = True

        RunReportButton.Focus()


    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        ' The connection is checked before permissions or selections, so nothing else runs while
        ' the database is unreachable.
        If DatabaseState.CanConnect = False Then

            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

        Else


            Try

                ' The user must hold both roles, and lacking either one ends the handler. The
                ' message puts the page Title into the localized text.
                If ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-Credentials") = False Then
                    HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
                    Exit Sub
                Else

                    If SiteGridView.SelectedItems.Count = 0 Then

                        HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
                    Else

                        Dim selectedSites As New List(Of Guid)

                        ' Each selected grid item is treated as a Site, and only its ID is passed
                        ' on, in selection order.
                        For Each selectedSite As Site In SiteGridView.SelectedItems

                            selectedSites.Add(selectedSite.ID)

                        Next

                        ' Positive values look ahead and negative values look back, so Past30Days
                        ' gives -30. Zero comes only from AllExpired, because the no-option case
                        ' exits before the viewer opens.
                        Dim DaysOffset As Integer = 0

                        If Next7DaysRadioButton.IsChecked = True Then

                            DaysOffset = 7

                        ElseIf Next14DaysRadioButton.IsChecked = True Then

                            DaysOffset = 14

                        ElseIf Next30DaysRadioButton.IsChecked = True Then

                            DaysOffset = 30

                        ElseIf Next60DaysRadioButton.IsChecked = True Then

                            DaysOffset = 60

                        ElseIf Next90DaysRadioButton.IsChecked = True Then

                            DaysOffset = 90

                        ElseIf Next180DaysRadioButton.IsChecked = True Then

                            DaysOffset = 180

                        ElseIf Next365DaysRadioButton.IsChecked = True Then

                            DaysOffset = 365

                        ElseIf Past7DaysRadioButton.IsChecked = True Then

                            DaysOffset = -7

                        ElseIf Past14DaysRadioButton.IsChecked = True Then

                            DaysOffset = -14

                        ElseIf Past30DaysRadioButton.IsChecked = True Then

                            DaysOffset = -30

                        ElseIf Past60DaysRadioButton.IsChecked = True Then

                            DaysOffset = -60

                        ElseIf Past90DaysRadioButton.IsChecked = True Then

                            DaysOffset = -90

                        ElseIf Past180DaysRadioButton.IsChecked = True Then

                            DaysOffset = -180

                        ElseIf Past365DaysRadioButton.IsChecked = True Then

                            DaysOffset = -365

                        ElseIf AllExpiredRadioButton.IsChecked = True Then

                            DaysOffset = 0

                        Else

                            ' This is reached only when no period option is checked.
                            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReportPeriod"), Title)

                            Exit Sub

                        End If

                        Dim ReportSelectionWindow As New ValvivioDialogWindow

                        ReportSelectionWindow.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)

                        ReportSelectionWindow.Content = New ReportViewerPage(DaysOffset, selectedSites)

                        ReportSelectionWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner

                        ReportSelectionWindow.WindowState = WindowState.Maximized

                        ' ShowDialog blocks this handler until the user closes the viewer.
                        ReportSelectionWindow.ShowDialog()

                    End If


                End If

            Catch ex As ValvivioDatabaseConnectionLostException

                ' A lost connection raised during any of the steps above, including inside the
                ' viewer, shows the same message as the initial connection check.
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

            End Try


        End If

    End Sub

End Class
