Imports System.IO
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Exports the people of a site (or those with no site) to comma-separated files: the people
''' found by ExportPeople.GetPeopleForExport, with the data of ExportPeopleSettings, one file per
''' table of the export.
''' </summary>
Public Class ExportPeopleSetup

    Private Sub ExportPeopleSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then ExportSites.ItemsSource = principal.Sites
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs)
        Dim site As Site = TryCast(ExportSites.SelectedItem, Site)
        Dim withoutSite As Boolean = NoSite.IsChecked = True
        If site Is Nothing AndAlso Not withoutSite Then
            MessageBox.Show(ResourceTools.GetResource("PleaseSelectSite"), ResourceTools.GetResource("ExportPeople"), MessageBoxButton.OK, MessageBoxImage.Warning)
            Return
        End If
        Dim dialog As New SaveFileDialog With {.Filter = "CSV (*.csv)|*.csv"}
        If dialog.ShowDialog() <> True Then Return
        Try
            Using New WaitCursor()
                Dim people As DataTable = ExportPeople.GetPeopleForExport(New PersonSearchCriteria(True) With {.WorkingSite = site, .NoSite = withoutSite})
                Dim settings As New ExportPeopleSettings With {
                    .ExportSite = site,
                    .NoSite = withoutSite,
                    .IncludeCredentials = IncludeCredentials.IsChecked = True,
                    .IncludeCredentialGroups = IncludeGroups.IsChecked = True,
                    .PeopleIDs = people.AsEnumerable().Select(Function(r) r.Field(Of Guid)("ID")).ToList()}
                Dim data As DataSet = settings.GetExportDataSet()
                If data Is Nothing Then
                    MessageBox.Show(ResourceTools.GetResource("DatabaseNotFoundMessage"), ResourceTools.GetResource("ExportPeople"), MessageBoxButton.OK, MessageBoxImage.Error)
                    Return
                End If
                For i As Integer = 0 To data.Tables.Count - 1
                    Dim fileName As String = If(i = 0, dialog.FileName, Path.Combine(Path.GetDirectoryName(dialog.FileName), $"{Path.GetFileNameWithoutExtension(dialog.FileName)}_{data.Tables(i).TableName}.csv"))
                    Using writer As New StreamWriter(fileName)
                        DataTableWriter.WriteDataTable(data.Tables(i), writer, True)
                    End Using
                Next
            End Using
            MessageBox.Show(ResourceTools.GetResource("ExportComplete"), ResourceTools.GetResource("ExportPeople"), MessageBoxButton.OK, MessageBoxImage.Information)
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToView"), ResourceTools.GetResource("ExportPeople")), ResourceTools.GetResource("ExportPeople"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            MessageBox.Show(ex.Message, ResourceTools.GetResource("ExportPeople"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
