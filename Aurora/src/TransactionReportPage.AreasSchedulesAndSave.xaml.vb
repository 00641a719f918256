' Keeps the report's filter collections in step with the area, zone, partition and schedule grids,
' and handles the "all" check boxes and the add, delete, save and exit-confirmation actions for
' the page's current report. Each grid has a DataLoaded handler that calls an Update method, which
' rebuilds the grid's selection from CurrentReport. Each grid also has a SelectionChanged handler
' that turns the user's picks into filter records. An Updating flag per grid links the two paths:
' while an Update method or a check box changes a selection, the matching handler returns early,
' so programmatic changes never add or remove filters. Save and ConfirmExit return Booleans that
' callers use to decide whether to carry on.
#Region " Imports "

Imports Valvivio.Enums
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension
Imports System.Text
Imports Valvivio.Commands
Imports Telerik.Windows.Controls
Imports System.Windows.Controls
Imports Telerik.Windows.JumpList
Imports System.Windows.Xps.Packaging
Imports System.Windows.Documents
Imports System.IO
Imports System.Windows.Markup
Imports Telerik.Windows.Controls.GridView
Imports Microsoft.Expression.Encoder.Controls.WPF.WPFDataPresentation
Imports System.Windows
Imports Telerik.Reporting.Paging
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Docking

#End Region

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region " Methods "

    ''' <summary>
    ''' Rebuilds the partition grid's selection from CurrentReport.DeviceFilters. A row is selected
    ''' when its "ID" equals some filter's Filter_ID, whatever that filter's type. CurrentReport
    ''' must already be set, because it is dereferenced without a check.
    ''' </summary>
    Private Sub UpdatePartitionGridView()

        If PartitionGridView Is Nothing Then Return

        ' Raises the flag that the partition SelectionChanged path checks, so the selections made
        ' below are not written back as new or removed filters.
        UpdatingPartitions = True

        ' Clears the selection first so rows without a matching filter end up unselected. With no
        ' filters, or an empty grid, the loop is skipped and nothing stays selected.
        PartitionGridView.UnselectAll()

        If CurrentReport.DeviceFilters.Count > 0 AndAlso PartitionGridView.Items.Count > 0 Then

            For Each item As DataRowView In PartitionGridView.Items

                Dim id As Guid = CType(item("ID"), Guid)

                ' Example: filters for IDs A and C, with rows A, B and C, leaves rows A and C
                ' selected and row B unselected.
                Dim index As Integer = CurrentReport.DeviceFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

                If index >= 0 Then

                    PartitionGridView.SelectedItems.Add(item)

                End If

            Next

        End If

        ' The flag is lowered only after the loop ends. If CType throws on a row whose ID is not a
        ' Guid, the flag stays True.
        UpdatingPartitions = False

    End Sub
    ''' <summary>
    ''' Runs when the grid's rows are bound. Without a report there is nothing to mirror, and the
    ''' Update method relies on CurrentReport not being Nothing.
    ''' </summary>
    Private Sub AreaGridView_DataLoaded(sender As Object, e As EventArgs) Handles AreaGridView.DataLoaded

        If CurrentReport Is Nothing Then Return

        UpdateAreaGridView()

    End Sub
    ''' <summary>
    ''' Turns user changes to the area selection into DeviceFilters edits. Removed rows are handled
    ''' before added rows, and every added row is stored as an Area filter.
    ''' </summary>
    Private Sub AreaGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles AreaGridView.SelectionChanged

        If CurrentReport Is Nothing Then Return

        If CurrentReport.DeviceFilters Is Nothing Then Return

        ' Set while UpdateAreaGridView or AllDevicesCheckBox_Checked is changing the selection, so
        ' those changes leave the filter collection alone.
        If UpdatingAreas Then Return

        ' The lookup matches on Filter_ID only. A removed row drops whatever device filter carries
        ' its Guid, and only the first match is removed.
        For Each removedItem As DataRowView In e.RemovedItems

            Dim id As Guid = CType(removedItem("ID"), Guid)

            Dim filter As TransactionReportFilter = CurrentReport.DeviceFilters.ToList().Find(Function(f) f.Filter_ID = id)

            If filter IsNot Nothing Then

                CurrentReport.DeviceFilters.Remove(filter)

            End If

        Next

        ' The "ID" cell must hold a Guid. A DBNull or any other type makes CType throw, and the
        ' handler stops partway through.
        For Each addedItem As DataRowView In e.AddedItems

            Dim id As Guid = CType(addedItem("ID"), Guid)

            Dim index As Integer = CurrentReport.DeviceFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

            ' Filters are keyed by Filter_ID, so an ID that already has a filter is not added
            ' again.
            If index = -1 Then

                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Area)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Same reselection as UpdatePartitionGridView, for the area grid and its UpdatingAreas flag. A
    ''' Zone or Partition filter with the same Guid would also select the row, because the filter
    ''' type is not compared.
    ''' </summary>
    Private Sub UpdateAreaGridView()

        If AreaGridView Is Nothing Then Return

        UpdatingAreas = True

        AreaGridView.UnselectAll()

        ' When no device filters exist, the grid is left with nothing selected after UnselectAll.
        If CurrentReport.DeviceFilters.Count > 0 AndAlso AreaGridView.Items.Count > 0 Then

            For Each item As DataRowView In AreaGridView.Items

                Dim id As Guid = CType(item("ID"), Guid)

                Dim index As Integer = CurrentReport.DeviceFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

                If index > -1 Then

                    AreaGridView.SelectedItems.Add(item)

                End If

            Next

        End If

        UpdatingAreas = False

    End Sub
    Private Sub ZoneGridView_DataLoaded(sender As Object, e As EventArgs) Handles ZoneGridView.DataLoaded

        If CurrentReport Is Nothing Then Return

        UpdateZoneGridView()

    End Sub
    ''' <summary>
    ''' Same add and remove logic as the area handler. New filters are created with type Zone, in
    ''' the same DeviceFilters collection that holds areas.
    ''' </summary>
    Private Sub ZoneGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles ZoneGridView.SelectionChanged

        If CurrentReport Is Nothing Then Return

        If CurrentReport.DeviceFilters Is Nothing Then Return

        If UpdatingZones Then Return

        For Each removedItem As DataRowView In e.RemovedItems

            Dim id As Guid = CType(removedItem("ID"), Guid)

            Dim filter As TransactionReportFilter = CurrentReport.DeviceFilters.ToList().Find(Function(f) f.Filter_ID = id)

            If filter IsNot Nothing Then

                CurrentReport.DeviceFilters.Remove(filter)

            End If

        Next

        For Each addedItem As DataRowView In e.AddedItems

            Dim id As Guid = CType(addedItem("ID"), Guid)

            Dim index As Integer = CurrentReport.DeviceFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

            ' Adds a filter only when no device filter of any type already carries this ID.
            If index = -1 Then

                CurrentReport.DeviceFilters.Create(id, ReportFilterType.Zone)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Reselects the zone grid from DeviceFilters while UpdatingZones suppresses
    ''' ZoneGridView_SelectionChanged. CurrentReport must not be Nothing.
    ''' </summary>
    Private Sub UpdateZoneGridView()

        If ZoneGridView Is Nothing Then Return

        UpdatingZones = True

        ZoneGridView.UnselectAll()

        If CurrentReport.DeviceFilters.Count > 0 AndAlso ZoneGridView.Items.Count > 0 Then

            For Each item As DataRowView In ZoneGridView.Items

                Dim id As Guid = CType(item("ID"), Guid)

                Dim index As Integer = CurrentReport.DeviceFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

                If index >= 0 Then

                    ZoneGridView.SelectedItems.Add(item)

                End If

            Next

        End If

        UpdatingZones = False

    End Sub
    ''' <summary>
    ''' Restores schedule selections once the schedule rows are bound, provided a report is loaded.
    ''' </summary>
    Private Sub ScheduleGridView_DataLoaded(sender As Object, e As EventArgs) Handles ScheduleGridView.DataLoaded

        If CurrentReport Is Nothing Then Return

        UpdateScheduleGridView()

    End Sub
    ''' <summary>
    ''' Schedule selections are kept in ScheduleFilters, matched by Filter_ID.
    ''' </summary>
    Private Sub ScheduleGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles ScheduleGridView.SelectionChanged

        If CurrentReport Is Nothing Then Return

        ' The guard checks DeviceFilters, while the loops below read and write ScheduleFilters.
        If CurrentReport.DeviceFilters Is Nothing Then Return

        If UpdatingSchedules Then Return

        For Each removedItem As DataRowView In e.RemovedItems

            Dim id As Guid = CType(removedItem("ID"), Guid)

            Dim filter As TransactionReportFilter = CurrentReport.ScheduleFilters.ToList().Find(Function(f) f.Filter_ID = id)

            If filter IsNot Nothing Then

                CurrentReport.ScheduleFilters.Remove(filter)

            End If

        Next

        For Each addedItem As DataRowView In e.AddedItems

            Dim id As Guid = CType(addedItem("ID"), Guid)

            ' Here a duplicate is detected with Find rather than FindIndex. The effect is the
            ' same: an ID that already has a schedule filter is not added twice.
            Dim filter As TransactionReportFilter = CurrentReport.ScheduleFilters.ToList().Find(Function(f) f.Filter_ID = id)

            If filter Is Nothing Then

                ' Schedule rows are stored with type TimeZone.
                CurrentReport.ScheduleFilters.Create(id, ReportFilterType.TimeZone)

            End If

        Next

    End Sub
    ''' <summary>
    ''' Mirrors ScheduleFilters into the schedule grid. It follows the same steps as the device
    ''' grids but reads the separate schedule collection.
    ''' </summary>
    Private Sub UpdateScheduleGridView()

        If ScheduleGridView Is Nothing Then Return

        UpdatingSchedules = True

        ScheduleGridView.UnselectAll()

        If CurrentReport.ScheduleFilters.Count > 0 AndAlso ScheduleGridView.Items.Count > 0 Then

            For Each item As DataRowView In ScheduleGridView.Items

                Dim id As Guid = CType(item("ID"), Guid)

                Dim index As Integer = CurrentReport.ScheduleFilters.ToList().FindIndex(Function(f) f.Filter_ID = id)

                If index >= 0 Then

                    ScheduleGridView.SelectedItems.Add(item)

                End If

            Next

        End If

        UpdatingSchedules = False

    End Sub

#Region " Check Boxes "

    ''' <summary>
    ''' Checking "all devices" clears the selection of every device-type grid. The method returns
    ''' before clearing anything if any one of the grids does not exist yet.
    ''' </summary>
    Private Sub AllDevicesCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllDevicesCheckBox.Checked

        If CurrentReport Is Nothing Then Return
        If PanelGridView Is Nothing Then Return
        If DoorGridView Is Nothing Then Return
        If EPlexDoorGridView Is Nothing Then Return
        If BestDoorGridView Is Nothing Then Return
        If AuxiliaryOutputGridView Is Nothing Then Return
        If InputGridView Is Nothing Then Return
        If IOCBGridView Is Nothing Then Return
        If FloorGridView Is Nothing Then Return
        If PartitionGridView Is Nothing Then Return
        If AreaGridView Is Nothing Then Return
        If ZoneGridView Is Nothing Then Return

        ' Each clear is wrapped in its grid's flag, so handlers that honour the flag, such as the
        ' area and zone ones here, do not remove filters. The report's filter records are
        ' therefore left as they were.
        UpdatingPanels = True
        PanelGridView.SelectedItems.Clear()
        UpdatingPanels = False

        UpdatingDoors = True
        DoorGridView.SelectedItems.Clear()
        UpdatingDoors = False

        UpdatingEPlexDoors = True
        EPlexDoorGridView.SelectedItems.Clear()
        UpdatingEPlexDoors = False

        UpdatingBestDoors = True
        BestDoorGridView.SelectedItems.Clear()
        UpdatingBestDoors = False

        UpdatingAuxiliaryOutputs = True
        AuxiliaryOutputGridView.SelectedItems.Clear()
        UpdatingAuxiliaryOutputs = False

        UpdatingInputs = True
        InputGridView.SelectedItems.Clear()
        UpdatingInputs = False

        UpdatingIOCBs = True
        IOCBGridView.SelectedItems.Clear()
        UpdatingIOCBs = False

        UpdatingFloors = True
        FloorGridView.SelectedItems.Clear()
        UpdatingFloors = False

        UpdatingPartitions = True
        PartitionGridView.SelectedItems.Clear()
        UpdatingPartitions = False

        UpdatingAreas = True
        AreaGridView.SelectedItems.Clear()
        UpdatingAreas = False

        UpdatingZones = True
        ZoneGridView.SelectedItems.Clear()
        UpdatingZones = False

    End Sub
    ''' <summary>
    ''' Unchecking "all people" refreshes the people list at once, unless searching is set to run
    ''' only when asked for.
    ''' </summary>
    Private Sub AllPeopleCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles AllPeopleCheckBox.Unchecked

        If Not ManualSearch Then SearchPeople()

    End Sub
    ''' <summary>
    ''' Clears the credential selection under UpdatingCredentials, so the credential selection
    ''' handler does not react to the clear.
    ''' </summary>
    Private Sub AllCredentialsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllCredentialsCheckBox.Checked

        If CurrentReport Is Nothing Then Return
        If CredentialGridView Is Nothing Then Return

        UpdatingCredentials = True
        CredentialGridView.SelectedItems.Clear()
        UpdatingCredentials = False

    End Sub
    ''' <summary>
    ''' Same pattern for the transaction grid, guarded by UpdatingTransactions.
    ''' </summary>
    Private Sub AllTransactionsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllTransactionsCheckBox.Checked

        If CurrentReport Is Nothing Then Return
        If TransactionGridView Is Nothing Then Return

        UpdatingTransactions = True
        TransactionGridView.SelectedItems.Clear()
        UpdatingTransactions = False

    End Sub
    ''' <summary>
    ''' Clears the schedule selection under UpdatingSchedules. ScheduleGridView_SelectionChanged
    ''' returns early, so ScheduleFilters keeps its entries.
    ''' </summary>
    Private Sub AllSchedulesCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllSchedulesCheckBox.Checked

        If CurrentReport Is Nothing Then Return
        If ScheduleGridView Is Nothing Then Return

        UpdatingSchedules = True
        ScheduleGridView.SelectedItems.Clear()
        UpdatingSchedules = False

    End Sub

#End Region

#Region " Button "

    ''' <summary>
    ''' A report is added only when the database is reachable. Otherwise a message is shown and no
    ''' state changes.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs)

        If DatabaseState.CanConnect Then

            ' Marks the page as working on a new report before AddReport runs.
            ExistingReport = False

            AddReport()

        Else

            HelperFunctions.DisplayDatabaseConnectionAddFailMessage()

        End If

    End Sub
    ''' <summary>
    ''' Deleting requires a connection, a selected report and the user's confirmation. A report that
    ''' scheduled report definitions use needs a second confirmation that names them.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then

            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()

            Return

        End If

        ' With nothing chosen, the drop-down is opened to prompt a choice instead of deleting
        ' anything.
        If ReportComboBox.SelectedItem Is Nothing Then

            ReportComboBox.IsDropDownOpen = True

            Return

        End If

        If CurrentReport IsNot Nothing Then

            ' Confirm the user wants to delete the report.
            Dim msg As String = String.Format(GetResource("ConfirmReportDeletion", Nothing), CurrentReport.Name)

            ' The default button is No, so pressing Enter does not delete.
            If MessageBox.Show(msg, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then

                Try

                    'Make sure this report is not being used by a scheduled report definition
                    Dim isScheduledList As New StringBuilder

                    ' IsScheduled fills isScheduledList, and that text is inserted into the second
                    ' confirmation message.
                    If CurrentReport.IsScheduled(isScheduledList) Then

                        msg = String.Format(GetResource("ConfirmScheduledReportDeletion", Nothing), CurrentReport.Name, isScheduledList)

                        If MessageBox.Show(msg, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then

                            ' After a delete, the combo box selection is cleared and
                            ' ExistingReport is reset. Declining the second prompt leaves
                            ' everything unchanged.
                            ApplicationSettings.TransactionReports.Delete(CurrentReport)

                            ReportComboBox.SelectedItem = Nothing

                            ExistingReport = False

                        End If

                    Else

                        ApplicationSettings.TransactionReports.Delete(CurrentReport)

                        ReportComboBox.SelectedItem = Nothing

                        ExistingReport = False

                    End If

                Catch ex As System.Security.SecurityException

                    ' A permission failure only shows a message, with no logging and no rollback.
                    msg = String.Format(GetResource("NoPermissionToDelete", Nothing), Title)

                    HelperFunctions.DisplayErrorMessage(msg, Title)

                Catch ex As ValvivioDatabaseConnectionLostException

                    HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()

                Catch ex As Exception

                    ' For any other failure, pending changes on the report are rolled back, and
                    ' the full exception is logged before the generic message appears.
                    CurrentReport.RejectChanges()

                    msg = GetResource("DeleteError", Nothing)

                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

                    HelperFunctions.DisplayErrorMessage(msg, Title)

                End Try

            End If

        End If

    End Sub
    ''' <summary>
    ''' Returns True only after CurrentReport.Save succeeds, including a successful retry after a
    ''' concurrency conflict. Every failure path shows a message and returns False.
    ''' </summary>
    Public Function Save() As Boolean

        If Not DatabaseState.CanConnect Then

            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()

            Return False

        End If

        ' With no report selected, the method returns False without any message.
        If ReportComboBox.SelectedItem Is Nothing Then Return False

        Dim result As Boolean = False

        ' Try to validate.
        Dim errors As New List(Of String)
        Dim validationErrors As New List(Of ValvivioValidationError)

        ' Or, not OrElse, is used on purpose, so both checks run and both lists are filled. A grid
        ' binding error does not hide the report's own validation errors.
        If (Not ValidationHelper.IsValid(MainGrid, errors)) Or (Not CurrentReport.Validate(validationErrors)) Then

            ' Marks the offending bound controls using the report's validation errors before the
            ' combined message is shown.
            ValidationHelper.RevalidateBindings(MainGrid, validationErrors)

            For Each validationError As ValvivioValidationError In validationErrors

                Dim errorString As String = String.Empty

                ' Labels each error with the instance's Name when it has a non-blank one, and with
                ' its type name otherwise. For example, "Weekly: Name is required" or
                ' "TransactionReportFilter: <message>".
                If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then

                    errorString = String.Format("{0}: {1}", validationError.Instance.Name, validationError.ErrorMessage)

                Else

                    errorString = String.Format("{0}: {1}", validationError.Instance.GetType().Name, validationError.ErrorMessage)

                End If

                ' Removes duplicates, so an error reported by both checks appears only once.
                If Not errors.Contains(errorString) Then

                    errors.Add(errorString)

                End If

            Next

            Dim sb As New Text.StringBuilder()

            For Each errValvivio As String In errors

                sb.AppendLine(errValvivio)

            Next

            HelperFunctions.DisplayErrorMessage(sb.ToString(), Title)

            Return False

        End If

        ' Try to save.
        Try

            ' ExistingReport becomes True only when this call does not throw. Every catch below
            ' leaves result as False unless the retry succeeds.
            CurrentReport.Save()

            result = True

            ExistingReport = True

        Catch ex As ValvivioValidationException

            ValidationHelper.RevalidateBindings(MainGrid, ex.InvalidPropertyErrors)

            HelperFunctions.DisplayErrorMessage(ex.Message, Title)

        Catch ex As ValvivioConcurrencyException

            Dim concurrencyErrorCaption As String = GetResource("ConcurrencyExceptionTitle", Nothing)

            Dim concurrencyErrorMessage As String = GetResource("ConcurrencyExceptionMessage", Nothing)

            Dim res As MessageBoxResult = MessageBox.Show(concurrencyErrorMessage, concurrencyErrorCaption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

            ' Choosing No refreshes the collection with False and gives up. Choosing Yes refreshes
            ' with True and runs the whole Save again, validation included, and a new conflict
            ' asks the user again.
            If res = MessageBoxResult.No Then

                ApplicationSettings.TransactionReports.Refresh(False)

            Else

                ApplicationSettings.TransactionReports.Refresh(True)

                result = Save()

            End If

        Catch ex As ValvivioDatabaseConnectionLostException

            ' A lost connection only shows the save-failure message, and the method returns False.
            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()

        Catch ex As Exception

            Dim msg As String = GetResource("SaveError", Nothing)

            ' Logs the exception text and its stack trace, separated by new lines, then shows the
            ' generic error message.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))

            HelperFunctions.DisplayErrorMessage(msg, Title)

        End Try

        Return result

    End Function
    ''' <summary>
    ''' Returns False only when the user cancels the prompt or a requested save fails. Either result
    ''' tells the caller to stay on the page.
    ''' </summary>
    Public Function ConfirmExit() As Boolean

        Dim result As Boolean = True

        If CurrentReport IsNot Nothing Then

            If CurrentReport.WasModified Then

                Dim msg As String = GetResource("SaveChangesQuestion", Nothing)

                ' Yes saves, No discards, and Cancel or closing the box keeps the user on the
                ' page. No is the default button.
                Select Case MessageBox.Show(msg, CStr(GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation, MessageBoxResult.No)

                    Case MessageBoxResult.Yes

                        Using New WaitCursor

                            result = Save() ' Save changes made to the current report.

                        End Using

                    Case MessageBoxResult.No

                        ' Rolls the report back to its stored state and refreshes the controls so
                        ' they show that state.
                        If CurrentReport.WasModified Then

                            Using New WaitCursor

                                CurrentReport.RejectChanges()

                                UpdateUI()

                            End Using

                        End If

                        ' A new report that was never saved is taken out of the report collection
                        ' when its changes are discarded, so no empty entry is left behind.
                        If CurrentReport.IsNew Then

                            ApplicationSettings.TransactionReports.Remove(CurrentReport)

                            ExistingReport = False

                        Else

                            ExistingReport = True

                        End If

                    Case Else

                        result = False

                End Select

            Else

                ' Even an unmodified report that is new is removed on exit. ExistingReport ends up
                ' True only for a report that was loaded from storage.
                If CurrentReport.IsNew Then

                    ApplicationSettings.TransactionReports.Remove(CurrentReport)

                    ExistingReport = False

                Else

                    ExistingReport = True

                End If

            End If

        End If

        ' Also True when no report is loaded, because there is nothing to confirm.
        Return result

    End Function

#End Region

#End Region

End Class
