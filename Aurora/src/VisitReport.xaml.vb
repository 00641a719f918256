' Lets the user pick a visit report's dates, type, visit status, name filters and an optional
' field, then either shows the report in a maximized modal viewer or writes it to a CSV file and
' opens that file. Both buttons first call ParametersCorrect, which validates the inputs and
' stores them in private fields that the viewer page or CreateReport.VisitInformation then
' receives. The optional-field grid is bound to a local copy of
' ApplicationSettings.CommonOptionalFields. A CollectionChanged handler keeps that copy in step;
' it is attached when the copy is filled and detached on Unloaded.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports Valvivio.Enums

Public Class VisitReport

    ''' <summary>
    ''' The next five fields are written only by ParametersCorrect and read by the button handlers,
    ''' so they hold the values from the last successful validation.
    ''' </summary>
    Private ReportOptionalField As OptionalField
    Private StartReport As DateTime
    Private EndReport As DateTime
    Private ReportType As Integer
    Private VisitStatus As VisitStatus
    ''' <summary>
    ''' Local copy bound to the grid, so the shared settings collection is never edited from here.
    ''' </summary>
    Private _optionalFieldOptions As New ObservableCollection(Of OptionalField)

    Public ReadOnly Property OptionalFieldOptions As ObservableCollection(Of OptionalField)
        Get
            ' Lazy fill. An empty copy is rebuilt from the shared list and subscribed to its
            ' changes, so clearing the copy forces a fresh rebuild on the next read.
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObservableCollection(Of OptionalField)(ApplicationSettings.CommonOptionalFields)
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property

    Private Sub VisitReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Unchecking raises IncludeOptionalField_Unchecked, which also clears any grid selection.
        IncludeOptionalField.IsChecked = False
        PopulateOptionalFieldsGridView()
        RunReportButton.Focus()
    End Sub

    Private Function ParametersCorrect() As Boolean
        ' Checks run in a fixed order and stop at the first failure, showing one message:
        ' connection, permission, dates, optional field, report type.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People") Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport"), Title), Title)
            Return False
        End If

        If FromDate.SelectedValue Is Nothing OrElse ToDate.SelectedValue Is Nothing Then
            DisplayErrorMessage(GetResource("PleaseSelectReportDates"), Title)
            Return False
        Else
            If FromDate.SelectedDate > ToDate.SelectedDate Then
                DisplayErrorMessage(GetResource("FromDateGreaterThanToDate"), Title)
                Return False
            End If
        End If
        
        ' Widens the range to whole days, dropping any time the pickers carry. Picking the same
        ' day in both gives 00:00:00 to 23:59:59 of that day.
        StartReport = New Date(FromDate.SelectedDate.Value.Year, FromDate.SelectedDate.Value.Month, FromDate.SelectedDate.Value.Day, 0, 0, 0)
        endReport = New Date(ToDate.SelectedDate.Value.Year, ToDate.SelectedDate.Value.Month, ToDate.SelectedDate.Value.Day, 23, 59, 59)

        ' Reset on every call so a selection from an earlier run is not reused when the box is
        ' unchecked or another report type is chosen.
        ReportOptionalField = Nothing
        If ListAllVisitorsRadioButton.IsChecked AndAlso IncludeOptionalField.IsChecked Then
            If OptionalFieldsGridView.SelectedItem Is Nothing Then
                DisplayErrorMessage(GetResource("PleaseSelectOptionalField"), Title)
                Return False
            End If

            ReportOptionalField = TryCast(OptionalFieldsGridView.SelectedItem, OptionalField)
        End If

        ' The first checked button in this order sets the type code passed on: single 0, returning
        ' 1, by month 2, by week 3, list all 4.
        If SingleVisitRadioButton.IsChecked = True Then
            ReportType = 0
        ElseIf ReturningVisitsRadioButton.IsChecked = True
            ReportType = 1
        ElseIf TotalByMonthRadioButton.IsChecked = True
            ReportType = 2
        ElseIf TotalByWeekRadioButton.IsChecked = True
            ReportType = 3
        ElseIf ListAllVisitorsRadioButton.IsChecked = True
            ReportType = 4
        Else
            DisplayErrorMessage(GetResource("PleaseSelectReportCriteria"), Title)
            Return False
        End If

        ' The combo index is shifted down by one before the cast, so index 0 gives -1 and index 1
        ' gives 0.
        VisitStatus = CType(VisitStatusComboBox.SelectedIndex - 1, VisitStatus)
        Return True
    End Function

    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click
        If Not ParametersCorrect() Then Exit Sub

        Try
            Dim win As New ValvivioDialogWindow
            win.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer")
            win.Content = New ReportViewerPage(ReportType, VisitStatus, StartReport, EndReport, GivenNameTextBox.Text, SurnameTextBox.Text, ReportOptionalField)
            win.WindowStartupLocation = System.Windows.WindowStartupLocation.CenterOwner
            win.WindowState = System.Windows.WindowState.Maximized
            win.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    Private Sub PopulateOptionalFieldsGridView()
        If OptionalFieldsGridView Is Nothing Then Return
        ' Clearing makes the OptionalFieldOptions getter rebuild from the shared list. Resetting
        ' ItemsSource to Nothing first makes the grid rebind to the rebuilt collection.
        _optionalFieldOptions.Clear()
        OptionalFieldsGridView.ItemsSource = Nothing
        OptionalFieldsGridView.ItemsSource = OptionalFieldOptions
    End Sub

    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Mirrors only Add and Remove, skipping items already present or already absent. Other
        ' actions such as Replace or Reset leave the copy unchanged.
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each newOptionalField In e.NewItems
                        If Not (_optionalFieldOptions.Contains(newOptionalField)) Then _optionalFieldOptions.Add(newOptionalField)
                    Next
                End If
            Case NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each oldOptionalField In e.OldItems
                        If _optionalFieldOptions.Contains(oldOptionalField) Then _optionalFieldOptions.Remove(oldOptionalField)
                    Next
                End If
        End Select
    End Sub

    Private Sub IncludeOptionalField_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles IncludeOptionalField.Unchecked
        ' Keeps a hidden selection from being used once the option is turned off.
        OptionalFieldsGridView.SelectedItems.Clear()
    End Sub

    Private Sub VisitReport_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
        ' Detaches from the shared collection so it stops calling back into this page after it
        ' leaves the tree.
        RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
    End Sub

    Private Sub ListAllVisitorsRadioButton_Unchecked(sender As Object, e As RoutedEventArgs) Handles ListAllVisitorsRadioButton.Unchecked
        ' Cascades into IncludeOptionalField_Unchecked, so leaving the list-all report also clears
        ' the field selection.
        IncludeOptionalField.IsChecked = False
    End Sub

    Private Sub ExportReportButton_Click( sender As Object,  e As RoutedEventArgs) Handles ExportReportButton.Click
        If Not ParametersCorrect() Then Return

        Try
            Dim report As DataTable = CreateReport.VisitInformation(ReportType, VisitStatus, StartReport, EndReport, GivenNameTextBox.Text, SurnameTextBox.Text, ReportOptionalField)
            ' Nothing means there is no data to export, and the method ends without a message.
            If report Is Nothing Then Return

            Dim reportName As String = GetResource("VisitList")
            Try
                ' Folder named after the localized report name under the user's Personal folder;
                ' CreateDirectory makes any missing parts.
                Dim exportLocation As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), reportName)
                If Not System.IO.Directory.Exists(exportLocation) Then
                    System.IO.Directory.CreateDirectory(exportLocation)
                End If

                ' Joins the folder, report name, localized "run on", the date as yyyy-MM-dd,
                ' localized "at" and the time as HH mm, separated by spaces, so exports made in
                ' different minutes get different names.
                Dim exportFilename As String = String.Format("{0} {1} {2} {3} {4} {5}.csv", exportLocation, reportName, GetResource("RunOn"), Now.ToString("yyyy-MM-dd"), GetResource("at"), Now.ToString("HH mm"))

                Using sw As New System.IO.StreamWriter(exportFilename)

                    Dim headers As IEnumerable(Of String)
                    Dim columns As String()

                    ' Headers and columns are parallel arrays that must stay the same length and
                    ' order; the last header is blank when no optional field was chosen.
                    if ApplicationSettings.AppSettings.MiddleNameEnabled Then
                        headers = { GetResource("Surname"), GetResource("MiddleName"), GetResource("GivenName"), ResourceTools.LocalizationExtension.GetResource("ArrivalTime"), _
                            ResourceTools.LocalizationExtension.GetResource("DepartureTime"), ResourceTools.LocalizationExtension.GetResource("Status"), If(ReportOptionalField Is Nothing, "", ReportOptionalField.Name) }
                        columns = { "Surname", "MiddleName", "GivenName", "Arrival", "Departure", "Status", "Value" } 
                    Else
                        headers = { GetResource("Surname"), GetResource("GivenName"), ResourceTools.LocalizationExtension.GetResource("ArrivalTime"), _
                            ResourceTools.LocalizationExtension.GetResource("DepartureTime"), ResourceTools.LocalizationExtension.GetResource("Status"), If(ReportOptionalField Is Nothing, "", ReportOptionalField.Name) }
                        columns = { "Surname", "GivenName", "Arrival", "Departure", "Status", "Value" }
                    End If

                    Dim dataTableToWrite As DataTable
                    ' Keeps only the listed columns, in that order. Passing False keeps duplicate
                    ' rows.
                    dataTableToWrite = New DataView(report).ToTable(False, columns)

                    DataTableWriter.WriteDataTable(dataTableToWrite, sw, True, headers)
                End Using
                ' Hands the file to the shell so it opens in whatever program is associated with
                ' .csv.
                System.Diagnostics.Process.Start(exportFilename)
            Catch ex As Exception
                DisplayExceptionMessage(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport"), reportName, ex)
            End Try
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub
End Class
