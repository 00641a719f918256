' Builds a reader access report for one site, either shown in a maximized viewer dialog or
' exported to a CSV file that is then opened. Picking a site fills the reader grid from that
' site's ACU panels, and the report covers the readers the user selects there. Both buttons first
' call ParametersCorrect, which checks the connection, the roles and the selections, and stores
' the chosen site in ReportSite. After that, both buttons build the same reader list and column
' layout.
Imports System.IO
Public Class ReaderAccessReport
    ''' <summary>
    ''' Set only by ParametersCorrect, so the run and export handlers may read its ID and Name only
    ''' after that check has returned True.
    ''' </summary>
    Private ReportSite As Site
    ''' <summary>
    ''' The same list instance is rebuilt by GetReaders and bound to the grid; its count is compared
    ''' with the selected-row count to decide whether every reader was chosen.
    ''' </summary>
    Private ReportReaders As New List(Of Reader)

    Private Sub ReaderAccessReport_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        RunReportButton.Focus()
    End Sub

    Private Sub ReaderGridView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ReaderGridView.Loaded
        GetReaders()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' SelectionChanged can fire while the XAML is still loading, before the grid exists; the
        ' grid's own Loaded handler does the first fill instead.
        If ReaderGridView IsNot Nothing Then GetReaders()
    End Sub

    Private Sub GetReaders()
        ReportReaders.Clear()
        ' The grid is unbound before the list is refilled and bound again afterwards, because a
        ' plain List raises no change notifications and the grid would otherwise keep showing the
        ' old rows.
        ReaderGridView.ItemsSource = Nothing
        ' With no site selected the grid stays empty.
        If SiteComboBox.SelectedItem Is Nothing Then Exit Sub
        For Each sitePanel In DirectCast(SiteComboBox.SelectedItem, Site).Panels
            ' GetType Is compares exact runtime types, so only panels that are exactly ACU
            ' contribute readers; a panel of a derived type would be skipped.
            If sitePanel.GetType() Is GetType(ACU) Then
                For Each acuReader In DirectCast(sitePanel, ACU).Readers
                    ReportReaders.Add(acuReader)
                Next
            End If
        Next
        ReaderGridView.ItemsSource = ReportReaders
    End Sub

    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        If Not ParametersCorrect() Then Exit Sub
        Try
            Dim ReaderIDs As New List(Of Guid)
            Dim IncludeAllReaders As Boolean = False
            ' Selecting every row sends an empty ID list with IncludeAllReaders True; for example,
            ' 3 of 5 readers selected sends those 3 IDs with the flag False.
            If ReaderGridView.SelectedItems.Count = ReportReaders.Count Then
                IncludeAllReaders = True
            Else
                For Each selectedReader As Reader In ReaderGridView.SelectedItems
                    ReaderIDs.Add(selectedReader.ID)
                Next
            End If
            Dim groupingColumns As New List(Of Enums.ReportColumns)
            Dim displayedColumns As New List(Of Enums.ReportColumns)
            ' Grouping by group makes the group the heading, with reader and, if requested, panel
            ' as columns; otherwise rows are grouped by panel (when shown) then reader, with group
            ' as a column. Time zone is always the last displayed column.
            If GroupByGroup.IsChecked Then
                groupingColumns.Add(Enums.ReportColumns.GroupName)
                displayedColumns.Add(Enums.ReportColumns.Reader)
                If ShowACU.IsChecked Then displayedColumns.Add(Enums.ReportColumns.Panel)
            Else
                If ShowACU.IsChecked Then groupingColumns.Add(Enums.ReportColumns.Panel)
                groupingColumns.Add(Enums.ReportColumns.Reader)
                displayedColumns.Add(Enums.ReportColumns.GroupName)
            End If
            displayedColumns.Add(Enums.ReportColumns.TimeZone)
            Dim newDialogWindow As New ValvivioDialogWindow
            newDialogWindow.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            newDialogWindow.Content = New ReportViewerPage(ReportSite.ID, ReportSite.Name, _
                                        ReaderIDs, IncludeAllReaders, displayedColumns, groupingColumns, ShowACU.IsChecked, _
                                        IncludeSchedules.IsChecked, IncludeGroups.IsChecked, IncludePeople.IsChecked, _
                                        IncludePersonType.IsChecked, SortBySurname.IsChecked)
            newDialogWindow.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            newDialogWindow.WindowState = Windows.WindowState.Maximized
            ' ShowDialog blocks until the viewer is closed.
            newDialogWindow.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub ExportReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ExportReportButton.Click
        If Not ParametersCorrect() Then Exit Sub
        Dim ReaderIDs As New List(Of Guid)
        Dim IncludeAllReaders As Boolean = False
        If ReaderGridView.SelectedItems.Count = ReportReaders.Count Then
            IncludeAllReaders = True
        Else
            For Each selectedReader As Reader In ReaderGridView.SelectedItems
                ReaderIDs.Add(selectedReader.ID)
            Next
        End If
        Dim groupingColumns As New List(Of Enums.ReportColumns)
        Dim displayedColumns As New List(Of Enums.ReportColumns)
        If GroupByGroup.IsChecked Then
            groupingColumns.Add(Enums.ReportColumns.GroupName)
            displayedColumns.Add(Enums.ReportColumns.Reader)
            If ShowACU.IsChecked Then displayedColumns.Add(Enums.ReportColumns.Panel)
        Else
            If ShowACU.IsChecked Then groupingColumns.Add(Enums.ReportColumns.Panel)
            groupingColumns.Add(Enums.ReportColumns.Reader)
            displayedColumns.Add(Enums.ReportColumns.GroupName)
        End If
        displayedColumns.Add(Enums.ReportColumns.TimeZone)
        Try
            ' A Nothing result ends the export without writing a file or showing a message.
            Dim reportDataSet As DataSet = CreateReport.ReaderAccess(ReportSite.ID, ReportSite.Name, ReaderIDs, IncludeAllReaders, _
            False, IncludeGroups.IsChecked, IncludePeople.IsChecked, IncludePersonType.IsChecked, SortBySurname.IsChecked, True)
            If reportDataSet Is Nothing Then Exit Sub
            Try
                ' Files go into a folder under My Documents named after this window's title, which
                ' is created on first use.
                Dim directoryPath As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Title)
                If Not Directory.Exists(directoryPath) Then
                    System.IO.Directory.CreateDirectory(directoryPath)
                End If
                ' The name is stamped to the minute, so two exports in the same minute get the
                ' same path, and the StreamWriter below overwrites the earlier file.
                Dim filename As String = String.Format("{0} {1} {2} {3} {4} {5}.csv", directoryPath, Title, GetResource("RunOn"), _
                                Now.ToString("yyyy-MM-dd"), GetResource("at"), Now.ToString("HH mm"))
                Using writer As New StreamWriter(filename)
                    ' Header names are supplied in the order of the CYVORIALs table columns. Site and
                    ' ACU headers are always written, even when Show ACU is off.
                    Dim ColumnNames As IEnumerable(Of String)
                    ' The header count follows the options: 5 names without people, 8 with people,
                    ' plus one each for middle name and person type, giving up to 10.
                    If IncludePeople.IsChecked Then
                        If ApplicationSettings.AppSettings.MiddleNameEnabled Then
                            If IncludePersonType.IsChecked Then
                                ColumnNames = {GetResource("Site"), GetResource("ACU"), GetResource("Reader"), GetResource("Group"), GetResource("Schedule"), _
                                              GetResource("Surname"), GetResource("GivenName"), GetResource("MiddleName"), GetResource("Credential"), GetResource("PersonType")}
                            Else
                                ColumnNames = {GetResource("Site"), GetResource("ACU"), GetResource("Reader"), GetResource("Group"), GetResource("Schedule"), _
                                               GetResource("Surname"), GetResource("GivenName"), GetResource("MiddleName"), GetResource("Credential")}
                            End If
                        Else
                            If IncludePersonType.IsChecked Then
                                ColumnNames = {GetResource("Site"), GetResource("ACU"), GetResource("Reader"), GetResource("Group"), GetResource("Schedule"), _
                                              GetResource("Surname"), GetResource("GivenName"), GetResource("Credential"), GetResource("PersonType")}
                            Else
                                ColumnNames = {GetResource("Site"), GetResource("ACU"), GetResource("Reader"), GetResource("Group"), GetResource("Schedule"), _
                                              GetResource("Surname"), GetResource("GivenName"), GetResource("Credential")}
                            End If
                        End If
                    Else
                        ColumnNames = {GetResource("Site"), GetResource("ACU"), GetResource("Reader"), GetResource("Group"), GetResource("Schedule")}
                    End If
                    DataTableWriter.WriteDataTable(reportDataSet.Tables("CYVORIALs"), writer, True, ColumnNames)
                End Using
                ' Opens the CSV with whatever application the system associates with the file; a
                ' failure here is reported through the export error message below.
                Process.Start(filename)
            Catch ex As Exception
                ' This inner catch covers folder, file and launch errors; the outer catch handles
                ' only the connection loss raised while building the data.
                DisplayExceptionMessage(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing), Title, ex)
            End Try
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Function ParametersCorrect() As Boolean
        ' Checks run in a fixed order: connection, roles, site, then reader selection. The first
        ' one that fails shows its own message and returns False.
        If Not DAL.DbExtensions.DatabaseState.CanConnect() Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If
        ' The user must hold all three roles, not just one of them.
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-TimeZones", "View-Groups") Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return False
        End If
        ' With nothing selected, DirectCast yields Nothing, so the next check also covers the case
        ' of no site being chosen.
        ReportSite = DirectCast(SiteComboBox.SelectedItem, Site)
        If ReportSite Is Nothing Then
            DisplayErrorMessage(GetResource("PleaseSelectSite"), Title)
            Return False
        End If
        If ReaderGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(GetResource("PleaseSelectReader"), Title)
            Return False
        End If
        Return True
    End Function

End Class
