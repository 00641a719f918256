' Lets the user pick sites and a report period, then opens the report viewer for them in a modal
' window. On load every site is selected and the run button gets focus. Clicking run checks four
' things in turn: a database connection, the CanRunReports role, at least one site, and a period.
' Each failed check shows an error and stops. Otherwise the selected site IDs and day count go to
' a ReportViewerPage hosted in a maximized dialog.
Imports System.ComponentModel.DataAnnotations
Imports System.Threading
Imports System.Windows
Imports Valvivio.DAL

''' <summary>
''' Interaction logic for DoorAccessGrantedReportPage.xaml
''' </summary>
Partial Public Class DoorAccessGrantedReportPage

    ''' <summary>
    ''' All sites start selected, so the report can run across every site without extra clicks.
    ''' </summary>
    Private Sub DoorAccessGrantedReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SiteGridView.SelectAll()
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' This runs before the role check or any reading of the selection, so nothing further is
        ' attempted while the database is unreachable.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)),
                            CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)),
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If

        Try
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then
                ' The page title fills the placeholder in the localized permission message.
                Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title)
                MessageBox.Show(errorMessage, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            ' Returning here prevents the viewer from opening with an empty site list.
            If SiteGridView.SelectedItems.Count = 0 Then
                MessageBox.Show(Utils.GetResource("PleaseSelectSite"),
                                Title,
                                MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Return
            End If

            Dim siteIDs As New List(Of Guid)
            ' Each selected row is cast to Site, and only its ID is passed on, in selection order.
            For Each Site As Site In SiteGridView.SelectedItems
                siteIDs.Add(Site.ID)
            Next

            Dim days As Integer = 0
            ' The first checked radio button wins; for example, with the 30-day button checked,
            ' days becomes 30. Unchecked (False or Nothing) buttons never match True.
            Select Case True
                Case Days7RadioButton.IsChecked : days = 7
                Case Days14RadioButton.IsChecked : days = 14
                Case Days30RadioButton.IsChecked : days = 30
                Case Days60RadioButton.IsChecked : days = 60
                Case Days90RadioButton.IsChecked : days = 90
                Case Days180RadioButton.IsChecked : days = 180
                Case Else
                    MessageBox.Show(Utils.GetResource("PleaseSelectReportPeriod"),
                                                Title,
                                                MessageBoxButton.OK,
                                                MessageBoxImage.Error)

                    Return
            End Select

            Dim reportPreviewDialogWindow = New ValvivioDialogWindow With {.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                                                                          .Content = New ReportViewerPage(siteIDs, days),
                                                                          .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                                                          .WindowState = WindowState.Maximized}

            ' This blocks until the user closes the report viewer.
            reportPreviewDialogWindow.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            ' This shows the same message as the upfront check and covers a connection dropped
            ' after that check passed.
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionRunFail", Nothing)),
                            CStr(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)),
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
        End Try

    End Sub
End Class
