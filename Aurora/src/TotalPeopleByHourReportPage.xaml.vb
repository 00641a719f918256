Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

''' <summary>
''' Page for choosing which readers of the selected site count toward its hourly headcount report.
''' CurrentReport always belongs to the site last loaded into the grid.
''' </summary>
Public Class TotalPeopleByHourReportPage
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private CurrentReport As TotalPeopleByHourReport

    Private UpdatingReaders As Boolean
    Private RevertingSite As Boolean
    Private ReportReaders As New ObservableCollection(Of Reader)

    Private Sub TotalPeopleByHourReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Select the 1st site.
        SiteComboBox.SelectedIndex = 0
        PopulateReaderGridView()
        ReaderGridView.Focus()

        'Handle navigation away from this page. We can't put the code in OnNavigatedFrom because it doesn't get called when a
        'page is removed from the frame's back stack when the maximum back stack size is exceeded.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
    End Sub

#Region "Methods"
    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        If SiteComboBox.SelectedItem Is Nothing Then Return

        If RevertingSite Then Return

        'When a new site is selected, display the report and populate the readers grivdview for that site.
        If Not ConfirmExit() Then
            'Stay on the site whose report is still shown.
            RevertingSite = True
            If e.RemovedItems.Count > 0 Then SiteComboBox.SelectedItem = e.RemovedItems(0)
            RevertingSite = False
            Return
        End If
        PopulateReaderGridView()
    End Sub
    Private Sub PopulateReaderGridView()
        'Get the report for the selected site. If there is no selected site, set report to nothing.
        Dim selectedSite As Site = SiteComboBox.SelectedItem
        If selectedSite Is Nothing Then Return

        'Display existing report.
        CurrentReport = selectedSite.TotalPeopleByHourReport
        If CurrentReport Is Nothing Then Return
        ' Several Loaded and SelectionChanged handlers call this method. It returns quietly if the
        ' grid is not available yet.
        If ReaderGridView Is Nothing Then Return

        ' While this is set, ReaderGridView_SelectionChanged ignores the programmatic clearing and
        ' selecting below. Otherwise that handler would strip readers from CurrentReport.Readers.
        UpdatingReaders = True

        Using New WaitCursor
            'Populate the DataGrid. Note: in XAML code, DataGrid ItemsSource must be a collection or null, not a list or null.
            ReportReaders.Clear()
            If SiteComboBox.SelectedItem.Panels IsNot Nothing Then
                For Each sitePanel As Panel In SiteComboBox.SelectedItem.Panels
                    ' This is an exact runtime type match, so only panels whose type is ACU itself
                    ' contribute readers. Types derived from ACU are skipped.
                    If sitePanel.GetType Is GetType(ACU) Then
                        If CType(sitePanel, ACU).Readers IsNot Nothing Then
                            For Each panelReader In CType(sitePanel, ACU).Readers
                                ReportReaders.Add(panelReader)
                            Next
                        End If
                    End If
                Next
            End If

            ' Assigning the same collection instance again does not count as a property change.
            ' Clearing it first forces the grid to rebind.
            ReaderGridView.ItemsSource = Nothing
            ReaderGridView.ItemsSource = ReportReaders

            ReaderGridView.UnselectAll()
            'Select rows based on current report value
            If CurrentReport.Readers.Count > 0 Then
                If ReaderGridView.Items.Count <> 0 Then
                    For Each item As Reader In ReaderGridView.Items
                        Dim itemID = item.ID
                        ' Readers are matched by ID rather than by reference, because the report's
                        ' readers need not be the same objects as the panel readers. Object.Equals
                        ' also copes with Nothing IDs.
                        Dim index As Integer = CurrentReport.Readers.ToList.FindIndex(Function(x) Object.Equals(x.ID, itemID))
                        If index >= 0 Then
                            ReaderGridView.SelectedItems.Add(item)
                        End If
                    Next
                End If
            End If
        End Using

        UpdatingReaders = False
    End Sub

    'Save and refresh.
    Public Function Save() As Boolean
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return False
        End If
        If CurrentReport Is Nothing Then Return False

        Dim successful As Boolean = False

        'Validate and save.
        Dim errors As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)
        ' Or, not OrElse, so both validations always run and errors from both are collected.
        If (Not ValidationHelper.IsValid(Me, errors) Or
            Not CurrentReport.Validate(validationErrors)) Then

            'Missing/invalid data. Display error messages.
            'Record entity that this validation error mapped to.
            For Each validationError As ValvivioValidationError In validationErrors
                Dim errorMessage As String
                If Not String.IsNullOrWhiteSpace(validationError.InstanceName) Then
                    errorMessage = String.Format("{0}: {1}", validationError.InstanceName, validationError.ErrorMessage)
                Else
                    errorMessage = String.Format("{0}: {1}", validationError.Instance.GetType().Name, validationError.ErrorMessage)
                End If

                ' Messages are de-duplicated, so identical errors from several instances are
                ' listed once.
                If Not errors.Contains(errorMessage) Then errors.Add(errorMessage)

                'Collection for data mapping to viewmodel properties
                Dim dataBoundPropertyNames As New ObservableCollection(Of String)
                For Each propertyName As String In validationError.PropertyNames
                    ' For example, a Reader error on property Name becomes "Reader.Name". This
                    ' must happen before Instance is replaced below, because the type name is read
                    ' from the original instance.
                    dataBoundPropertyNames.Add(String.Format("{0}.{1}", validationError.Instance.GetType().Name, propertyName))
                Next
                validationError.PropertyNames = dataBoundPropertyNames
                ' The errors are re-pointed at the report's parent so the names map to properties
                ' bound on this page.
                validationError.Instance = CurrentReport.Parent
            Next


            ValidationHelperOld.ShowValidationErrors(Me, validationErrors)

            Dim problems As New StringBuilder()
            For Each [error] As String In errors
                problems.AppendLine([error])
            Next

            HelperFunctions.DisplayErrorMessage(problems.ToString(), Me.Title)
        Else
            'Good data. Save.
            Try
                Using New WaitCursor
                    CurrentReport.Save()
                    ' This is only reached if CurrentReport.Save did not throw.
                    successful = True
                End Using

            Catch ex As ValvivioValidationException
                'Guard against MaxStringLength problems. Note: here maybe because ValvivioValidation doesn't cancel the save when the user clicks the OK button
                ValidationHelper.RevalidateBindings(Me, ex.InvalidPropertyErrors)

                HelperFunctions.DisplayErrorMessage(ex.Message, Me.Title)
            Catch ex As ValvivioConcurrencyException
                Dim result As MessageBoxResult = MessageBox.Show(GetResource("ConcurrencyExceptionMessage", Nothing), GetResource("ConcurrencyExceptionTitle", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                If result = MessageBoxResult.No Then
                    'Don't save. Refresh display with Valvivio data.
                    CurrentReport.Refresh(False, False)
                Else
                    'Overwrite the modified data and save. Note: cannot refresh anything because the database will reject query for modified data.
                    CurrentReport.Refresh(True, False)
                    ' This retries after overwriting. A further conflict prompts the user again
                    ' through this same path.
                    successful = Save()
                End If

            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            End Try
        End If

        Return successful
    End Function

    'Prompt the user to save if there are changes and then leave the page. ConfirmExit returns True if the items are confirmed for discard
    'or are saved successfully.
    Public Function ConfirmExit() As Boolean
        If CurrentReport Is Nothing Then Return True

        Dim confirm As Boolean = True
        If CurrentReport.WasModified Then
            ' Yes returns the result of Save. No discards the changes and allows the exit. Cancel
            ' or closing the box returns False.
            Select Case MessageBox.Show(GetResource("SaveChangesQuestion", Nothing), GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                Case MessageBoxResult.Yes
                    'Yes they want to save the changes but only exit if the save succeeds.
                    Using New WaitCursor
                        confirm = Save()
                    End Using

                Case MessageBoxResult.No
                    'Discard reader modifications.
                    Using New WaitCursor
                        CurrentReport.RejectChanges()
                    End Using

                Case Else
                    confirm = False
            End Select
        End If

        ' An unmodified report always confirms.
        Return confirm
    End Function

    'Refresh display with Valvivio data.
    Public Sub Refresh()
        If CurrentReport Is Nothing Then Return

        'Refresh and rebind report readers.
        CurrentReport.Refresh(False, False)
        PopulateReaderGridView()
    End Sub
#End Region

#Region "Report"
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        'First make sure that we can connect to the database.
        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return
        End If

        'Get the report for the selected site. If there is no selected site, set report to nothing.
        If CurrentReport Is Nothing Then
            Dim siteToRunReport As Site = SiteComboBox.SelectedItem
            If siteToRunReport Is Nothing Then Return

            CurrentReport = siteToRunReport.TotalPeopleByHourReport

            If CurrentReport Is Nothing Then Return
        End If

        'Check for 1 Reader
        If CurrentReport.Readers.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReaders"), Title)
            Return
        End If

        Try
            'Generate the report
            Dim report As TotalPeopleByHourReportGenerator = CurrentReport.MakeReport

            'Launch the report
            Dim reportWindow As New ValvivioDialogWindow()
            reportWindow.Title = GetResource("ValvivioAuroraReportViewer", Nothing)
            reportWindow.Content = New ReportViewerPage(report)
            reportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            reportWindow.WindowState = WindowState.Maximized
            ' This blocks until the viewer window is closed.
            reportWindow.ShowDialog()

        Catch ex As SecurityException
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title)

        Catch ex As ValvivioValidationException
            HelperFunctions.DisplayErrorMessage(ex.Message, Me.Title)

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayErrorMessage(GetResource("DatabaseConnectionRunFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        End Try
    End Sub
#End Region

#Region "Context Exit"
    ''' <summary>
    ''' Without a database connection, navigation is cancelled without any prompt. With a
    ''' connection, it continues only if ConfirmExit returns True.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        'Navigation handler to prompt user if they want to leave the page if it has been modified. Weird stuff happens if no
        'database connection. This check stops the exit prompt if we have no connection
        If DatabaseState.CanConnect AndAlso ConfirmExit() = True Then
            'The user wants to navigate away from this page. Remove our handler to allow navigation to continue.
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            'Cancel the navigation away from this page.
            e.Cancel = True
        End If
    End Sub
#End Region

#Region "Reader Grid"
    Private Sub ReaderGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles ReaderGridView.Loaded
        PopulateReaderGridView()
    End Sub
    ''' <summary>
    ''' Keeps CurrentReport.Readers in step with the grid's selection, matching by ID.
    ''' </summary>
    Private Sub ReaderGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles ReaderGridView.SelectionChanged
        If CurrentReport Is Nothing Then Return
        If UpdatingReaders Then Return

        'Update the CurrentReport.Readers collection to match the ReaderGridView.SelectedItems collection.

        'First deselect removed readers.
        For Each item As Reader In e.RemovedItems
            Dim itemID = item.ID
            ' The matching report instance is removed, not the grid item, since the two may be
            ' different objects with the same ID.
            Dim matchingReader As Reader = CurrentReport.Readers.ToList.Find(Function(x) Object.Equals(x.ID, itemID))
            If matchingReader IsNot Nothing Then CurrentReport.Readers.Remove(matchingReader)
        Next

        'Now select newly selected readers.
        For Each item As Reader In e.AddedItems
            Dim itemID = item.ID
            Dim index As Integer = CurrentReport.Readers.ToList.FindIndex(Function(x) Object.Equals(x.ID, itemID))
            ' Only readers not already in the report are added, so reselecting a reader never
            ' creates a duplicate.
            If index = -1 Then
                CurrentReport.Readers.Add(item)
            End If
        Next
    End Sub
#End Region
End Class
