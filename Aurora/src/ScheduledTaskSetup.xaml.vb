' A WPF page for listing, adding, editing and deleting the scheduled tasks held in
' ApplicationSettings.ScheduledTasks. Tab 0 of ScheduledTaskTabControl shows the search grid and
' any higher tab shows the details of CurrentTask. PreviousTabIndex and CurrentTask are the state
' shared by the handlers, and ConfirmExit guards every way of leaving a modified task: a tab
' switch, a combo switch and page navigation. Loaded subscribes to collection changes and to
' navigation, and the Navigating handler removes both subscriptions once leaving is confirmed.
' Adds and removes in the settings collection are copied into the view model's list on the grid's
' dispatcher.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools

Partial Public Class ScheduledTaskSetup
    Inherits Page
    Implements INotifyPropertyChanged

#Region "Events"

    ''' <summary>
    ''' Raised from Loaded and whenever the tab control lands on index 0; DetailsDisplayed is raised
    ''' for any index above 0.
    ''' </summary>
    Public Event SearchDisplayed()
    Public Event DetailsDisplayed()
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Private Variables"

    ''' <summary>
    ''' Last tab index the page accepted, used to put the tab control back when a switch is refused.
    ''' </summary>
    Private PreviousTabIndex As Int32 = 0
    ''' <summary>
    ''' Task bound to the details panel, or Nothing when none is open; Save and ConfirmExit act only
    ''' on this task.
    ''' </summary>
    Private CurrentTask As ScheduledTask = Nothing

#End Region

#Region "Constructor"

    Public Sub New()

        Me.InitializeComponent()
    End Sub

#End Region

#Region "Private Methods"

    Private Sub ScheduledTaskSetup_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'Reset the tabs and data
        PreviousTabIndex = 0
        Me.CurrentTask = Nothing
        Me.ScheduledTaskComboBox.SelectedIndex = -1
        Me.ScheduledTaskComboBox.SelectedItem = Nothing
        ' PreviousTabIndex is already 0 here, so the tab SelectionChanged handler sees no change
        ' and does not prompt ConfirmExit.
        Me.ScheduledTaskTabControl.SelectedIndex = 0
        'Raise the event to show the search page
        RaiseEvent SearchDisplayed()

        ' Assumes the settings collection is an MTObservableCollection, since the cast fails
        ' otherwise; NavigationService_Navigating removes this subscription.
        AddHandler CType(ApplicationSettings.ScheduledTasks, MTObservableCollection(Of ScheduledTask)).CollectionChanged, AddressOf ScheduledTaskListChanged

        AddHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Me.AddTaskComboBox.Focus()

        If Not DatabaseState.CanConnect Then HelperFunctions.DisplayDatabaseNotFoundMessage()

    End Sub

    ''' <summary>
    ''' Same reset as Loaded without raising SearchDisplayed; PreviousTabIndex is zeroed before
    ''' SelectedIndex so the tab handler takes the change as no switch.
    ''' </summary>
    Private Sub ScheduledTaskSetup_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        Me.ScheduledTaskComboBox.SelectedIndex = -1
        Me.ScheduledTaskComboBox.SelectedItem = Nothing
        Me.CurrentTask = Nothing
        Me.PreviousTabIndex = 0
        Me.ScheduledTaskTabControl.SelectedIndex = 0

    End Sub

    Private Sub ScheduledTaskTabControl_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ScheduledTaskTabControl.SelectionChanged

        ' SelectionChanged bubbles up from selectors inside the tabs (combo boxes, grid), so only
        ' the tab control's own changes are processed.
        If Object.Equals(e.OriginalSource, Me.ScheduledTaskTabControl) Then

            If PreviousTabIndex <> Me.ScheduledTaskTabControl.SelectedIndex Then

                ' A switch is refused when the database is unreachable, or when leaving a details
                ' tab and ConfirmExit returns False. Example: on tab 1 with a modified task, the
                ' user clicks tab 0 and answers Yes, but Save fails, so the index is set back to
                ' 1. That re-raises this handler, which now finds the index equal to
                ' PreviousTabIndex and does nothing.
                If Not DatabaseState.CanConnect OrElse (PreviousTabIndex > 0 AndAlso Not ConfirmExit()) Then

                    Me.ScheduledTaskTabControl.SelectedIndex = Me.PreviousTabIndex

                Else

                    Me.PreviousTabIndex = Me.ScheduledTaskTabControl.SelectedIndex

                    If Not Me.ScheduledTaskTabControl.SelectedIndex > 0 Then
                        RaiseEvent SearchDisplayed()
                    Else
                        RaiseEvent DetailsDisplayed()
                    End If

                End If
            End If

            ' Stops the event bubbling further up the visual tree.
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' The clicked element's DataContext is the row's task; clicks that do not land on a task row
    ''' give Nothing and exit.
    ''' </summary>
    Private Sub ScheduledTaskGridView_MouseDoubleClick(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles ScheduledTaskGridView.MouseDoubleClick

        Me.CurrentTask = TryCast(TryCast(e.OriginalSource, FrameworkElement).DataContext, ScheduledTask)
        If Me.CurrentTask Is Nothing Then Exit Sub

        ' Clearing first makes the combo handler unbind the details, so the new assignment takes
        ' the "nothing bound" branch, binds the task without a ConfirmExit prompt and forces a
        ' rebind even if the same task was selected.
        Me.ScheduledTaskComboBox.SelectedItem = Nothing
        Me.ScheduledTaskComboBox.SelectedItem = Me.CurrentTask

        ' PreviousTabIndex is 0 when coming from the grid, so the tab handler raises
        ' DetailsDisplayed without prompting.
        Me.ScheduledTaskTabControl.SelectedIndex = 1

    End Sub

    ''' <summary>
    ''' Keeps the details panel's DataContext in step with the combo selection and asks ConfirmExit
    ''' before replacing a different bound task.
    ''' </summary>
    Private Sub ScheduledTaskComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ScheduledTaskComboBox.SelectionChanged

        If Object.Equals(e.OriginalSource, Me.ScheduledTaskComboBox) Then

            If Me.ScheduledTaskComboBox.SelectedItem IsNot Nothing Then

                ' Nothing bound yet, so the task is bound directly and the method returns before
                ' the report-control visibility update below.
                If Me.ScheduledTaskDetails.DataContext Is Nothing Then

                    Me.CurrentTask = CType(Me.ScheduledTaskComboBox.SelectedItem, ScheduledTask)
                    Me.ScheduledTaskDetails.DataContext = Me.CurrentTask
                    e.Handled = True
                    Exit Sub

                ElseIf Me.ScheduledTaskDetails.DataContext <> Me.ScheduledTaskComboBox.SelectedItem AndAlso (Not DatabaseState.CanConnect() OrElse Not Me.ConfirmExit(False)) Then

                    ' Puts the combo back on the bound task; this re-raises the handler, which
                    ' then finds selection and DataContext equal and changes nothing.
                    Me.ScheduledTaskComboBox.SelectedItem = Me.CurrentTask

                ElseIf Me.ScheduledTaskDetails.DataContext <> Me.ScheduledTaskComboBox.SelectedItem Then

                    ' Reached after ConfirmExit(False) returned True, which may have saved the old
                    ' task or rejected its changes.
                    Me.CurrentTask = CType(Me.ScheduledTaskComboBox.SelectedItem, ScheduledTask)
                    Me.ScheduledTaskDetails.DataContext = Me.CurrentTask

                End If

            Else
                ' An empty selection unbinds the details; CurrentTask is left as it was.
                Me.ScheduledTaskDetails.DataContext = Nothing

            End If

            ' Report types (TransactionReport, PeopleInformationReport) show the report picker,
            ' its label and the PDF option; all other types collapse them.
            If Me.CurrentTask IsNot Nothing Then
                Select Case Me.CurrentTask.Type
                    Case ScheduleType.TransactionReport, ScheduleType.PeopleInformationReport
                        Me.ReportComboBox.Visibility = Windows.Visibility.Visible
                        Me.ReportLabel.Visibility = Windows.Visibility.Visible
                        Me.PDFRadioButton.Visibility = Windows.Visibility.Visible
                    Case Else
                        Me.ReportComboBox.Visibility = Windows.Visibility.Collapsed
                        Me.ReportLabel.Visibility = Windows.Visibility.Collapsed
                        Me.PDFRadioButton.Visibility = Windows.Visibility.Collapsed
                End Select
            End If

            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' Filter handler for a CollectionViewSource. It accepts a report only if every site in its
    ''' SiteFilters is in the current principal's Sites. Example: filters on sites A and B with a
    ''' user holding only A rejects the report at B. It is accepted when SiteFilters or the
    ''' principal's Sites is Nothing.
    ''' </summary>
    Private Sub ReportTypeFilter(sender As Object, e As FilterEventArgs)
        Dim report As TransactionReport = TryCast(e.Item, TransactionReport)
        ' VB's And evaluates both operands, so the principal lookup runs even when SiteFilters is
        ' Nothing.
        If report.SiteFilters IsNot Nothing And (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing) Then
            For Each s In report.SiteFilters
                Dim siteId As Guid = s.Filter_ID.Value
                If (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.FirstOrDefault(Function(x) Object.Equals(x.ID, siteId)) Is Nothing) Then
                    e.Accepted = False
                    Exit Sub
                End If
            Next
        End If
        e.Accepted = True
    End Sub


    ''' <summary>
    ''' Index 0 is the placeholder entry. The role check runs before the index test, so every
    ''' selection, including the reset at the end, passes through it.
    ''' </summary>
    Private Sub AddTaskComboBox_SelectionChanged(ByVal sender As System.Object, ByVal e As SelectionChangedEventArgs) Handles AddTaskComboBox.SelectionChanged

        'Only allow Master, or Administrator to access this feature.
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("NoPermission"), Me.Title)
            Exit Sub
        End If

        Try

            If Me.AddTaskComboBox.SelectedIndex > 0 Then

                ' "Report" (index 1) adds a transaction report task, "Backup" (index 2) a
                ' database backup task.
                Dim NewScheduledTaskType As ScheduleType = If(Me.AddTaskComboBox.SelectedIndex = 1, ScheduleType.TransactionReport, ScheduleType.DatabaseBackup)

                If NewScheduledTaskType >= ScheduleType.DatabaseBackup Then

                    Dim NewScheduledTask As ScheduledTask = Nothing

                    Select Case NewScheduledTaskType
                        Case ScheduleType.TransactionReport
                            NewScheduledTask = ApplicationSettings.ScheduledTasks.Create(ScheduleType.TransactionReport)
                            Me.ReportComboBox.Visibility = Windows.Visibility.Visible
                            Me.ReportLabel.Visibility = Windows.Visibility.Visible
                            Me.PDFRadioButton.Visibility = Windows.Visibility.Visible
                        Case ScheduleType.DatabaseBackup
                            NewScheduledTask = ApplicationSettings.ScheduledTasks.Create(ScheduleType.DatabaseBackup)
                            ' The backup task gets ReportFormat PDF even though the report
                            ' controls are collapsed for it.
                            NewScheduledTask.ReportFormat = ReportFormat.PDF
                            Me.ReportComboBox.Visibility = Windows.Visibility.Collapsed
                            Me.ReportLabel.Visibility = Windows.Visibility.Collapsed
                            Me.PDFRadioButton.Visibility = Windows.Visibility.Collapsed
                    End Select

                    ' Goes through ScheduledTaskComboBox_SelectionChanged, which asks
                    ' ConfirmExit(False) first if a different task is bound.
                    Me.ScheduledTaskComboBox.SelectedItem = NewScheduledTask
                    Me.ScheduledTaskTabControl.SelectedIndex = 1
                    ' Resetting to the placeholder re-raises this handler, which stops at the
                    ' index test.
                    Me.AddTaskComboBox.SelectedIndex = 0

                End If

            End If

        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(GetResource("AddError"), Me.Title, ex)
        End Try

    End Sub

    ''' <summary>
    ''' The sender is a control whose DataContext is the row's task, read late-bound through the
    ''' Object parameter.
    ''' </summary>
    Private Sub DeleteButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Exit Sub
        End If

        'Check the scheduler is an admin
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermission"), Me.Title), Me.Title)
            Exit Sub
        End If

        Try

            Dim rowTask As ScheduledTask = TryCast(sender.DataContext, ScheduledTask)

            If rowTask IsNot Nothing Then

                ' Removing from the settings collection raises CollectionChanged, and
                ' ScheduledTaskListChanged then drops the row from the grid's list. Clearing the
                ' combo selection unbinds the details.
                If HelperFunctions.ConfirmInstantDelete(Utils.GetResource("ScheduledTask"), rowTask.Name, Me.Title) Then
                    ApplicationSettings.ScheduledTasks.Remove(rowTask)
                    CurrentTask = Nothing
                    ScheduledTaskComboBox.SelectedItem = Nothing
                End If

            End If

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()

        Catch ex As Exception
            Dim message As String = GetResource("DeleteError")
            ' The log entry is "Delete Error", then the exception text and its stack trace, each
            ' on a new line.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            HelperFunctions.DisplayErrorMessage(message, Me.Title)
        End Try

    End Sub

    ''' <summary>
    ''' Returns True only when CurrentTask was written; the database, role and task checks each
    ''' return False before validation runs.
    ''' </summary>
    Public Function Save() As Boolean

        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
            Return False
        End If

        'Check the scheduler is an admin
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermission"), Me.Title), Me.Title)
            Return False
        End If

        If CurrentTask Is Nothing Then Return False

        'Setup local variables
        Dim Saved As Boolean = False
        ' Binding errors from the details and model errors from Validate are merged below into one
        ' message.
        Dim ValidationList As New List(Of String)
        Dim InvalidPropertyErrors As New List(Of ValvivioValidationError)

        'Only perform save if the data passes validation
        If ValidationHelper.IsValid(Me.ScheduledTaskDetails, ValidationList) AndAlso CurrentTask.Validate(InvalidPropertyErrors) Then

            Try
                CurrentTask.Save()
                Saved = True

            Catch ex As ValvivioValidationException
                ' Hands the model's property errors back to the detail bindings so the affected
                ' fields show them.
                ValidationHelper.RevalidateBindings(Me.ScheduledTaskDetails, ex.InvalidPropertyErrors)
                HelperFunctions.DisplayErrorMessage(ex.Message, Me.Title)

            Catch ex As ValvivioConcurrencyException
                Dim ExceptionTitle As String = GetResource("ConcurrencyExceptionTitle")
                Dim ExceptionMessage As String = GetResource("ConcurrencyExceptionMessage")
                ' On No the collection is refreshed with False. On Yes it is refreshed with True
                ' and Save runs again, repeating every check above.
                Dim ApplicationSettingsMsgBoxResult As MessageBoxResult = MessageBox.Show(ExceptionMessage, ExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If ApplicationSettingsMsgBoxResult = MessageBoxResult.No Then
                    ApplicationSettings.ScheduledTasks.Refresh(False)
                Else
                    ApplicationSettings.ScheduledTasks.Refresh(True)
                    Me.Save()
                End If

            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()

            Catch ex As Exception
                Dim Message As String = GetResource("SaveError")
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                HelperFunctions.DisplayErrorMessage(Message, Me.Title)
            End Try

            'Otherwise, display the validation errors
        Else

            For Each Item As ValvivioValidationError In InvalidPropertyErrors
                Dim ValidationError As String

                ' Prefixes each error with the instance's Name when it has a non-blank Name
                ' property, else its type name, for example "ScheduledTask: message". The Name
                ' read is late-bound.
                If Item.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(Item.Instance.Name) Then
                    ValidationError = String.Format("{0}: {1}", Item.Instance.Name, Item.ErrorMessage)
                Else
                    ValidationError = String.Format("{0}: {1}", Item.Instance.GetType().Name, Item.ErrorMessage)
                End If

                ' Skips a model message that matches one already in the list.
                If Not ValidationList.Contains(ValidationError) Then ValidationList.Add(ValidationError)
            Next

            Dim ErrorMessage As New Text.StringBuilder
            For Each msg As String In ValidationList
                ErrorMessage.AppendLine(msg)
            Next

            HelperFunctions.DisplayErrorMessage(ErrorMessage.ToString, Me.Title)

        End If

        Return Saved

    End Function

    ''' <summary>
    ''' Returns True when the caller may move away from CurrentTask. A missing or unmodified task
    ''' returns True. Yes returns the result of Save; No rejects the changes, clears CurrentTask and
    ''' returns True. Non-admins see the permission error and also get True.
    ''' </summary>
    Public Function ConfirmExit(Optional ByVal goToSearch As Boolean = True) As Boolean

        'Check the user is an admin
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") AndAlso Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermission"), Me.Title), Me.Title)
            Return True
        End If

        Dim saved As Boolean = True

        If Me.CurrentTask Is Nothing Then Return saved

        If Me.CurrentTask.WasModified Then

            Select Case MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                Case MessageBoxResult.Yes

                    Using New WaitCursor

                        saved = Save()

                    End Using

                Case MessageBoxResult.No

                    Using New WaitCursor

                        Dim OldScheduledTask As ScheduledTask = Me.CurrentTask
                        ' CurrentTask is cleared before the tab switch below, so the re-entered
                        ' tab handler calls ConfirmExit again, finds no task and returns True at
                        ' once.
                        Me.CurrentTask = Nothing
                        OldScheduledTask.RejectChanges()

                        ' The combo handler passes False so the details tab stays open; VB's And
                        ' evaluates both sides here.
                        If goToSearch And Me.ScheduledTaskTabControl.SelectedIndex = 1 Then Me.ScheduledTaskTabControl.SelectedIndex = 0

                    End Using

                Case Else

                    saved = False

            End Select

        End If

        Return saved

    End Function

    ''' <summary>
    ''' Reloads the settings collection; the Add and Remove events it raises reach the grid through
    ''' ScheduledTaskListChanged.
    ''' </summary>
    Public Sub Refresh()
        If Not ApplicationSettings.ScheduledTasks Is Nothing Then
            ApplicationSettings.ScheduledTasks.Refresh(True)
        End If
    End Sub

    ''' <summary>
    ''' Navigation is cancelled while the database is unreachable or ConfirmExit refuses. Otherwise
    ''' both handlers added in Loaded are removed so the page stops reacting after it is left.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)

        'Make sure user can save prior to unbinding any events
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
            RemoveHandler CType(ApplicationSettings.ScheduledTasks, MTObservableCollection(Of ScheduledTask)).CollectionChanged, AddressOf ScheduledTaskListChanged
        Else
            e.Cancel = True
        End If

    End Sub

    ''' <summary>
    ''' Copies Add and Remove actions from the settings collection into the view model's
    ''' ScheduledTasks list, which feeds the grid. Other actions such as Reset or Replace are
    ''' ignored. Each item is queued with BeginInvoke on the grid's dispatcher, so the list changes
    ''' on the UI thread after this handler returns.
    ''' </summary>
    Private Sub ScheduledTaskListChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)

        ' FindResource throws if the ApplicationSettingsVM resource cannot be found from this
        ' page.
        Dim vm As ApplicationSettingsViewModel = CType(Me.FindResource("ApplicationSettingsVM"), ApplicationSettingsViewModel)

        'Revert processing will remove items from ApplicationSettings collection, but needs to be reverted in grid.
        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                Me.ScheduledTaskGridView.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), item, vm.ScheduledTasks)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                Me.ScheduledTaskGridView.Dispatcher.BeginInvoke(New RemoveItemDelegate(AddressOf RemoveItem), item, vm.ScheduledTasks)
            Next
        End If

    End Sub

    ''' <summary>
    ''' The Contains test makes a repeated add of the same task harmless.
    ''' </summary>
    Private Sub AddItem(task As ScheduledTask, list As ObservableCollection(Of ScheduledTask))
        If Not list.Contains(task) Then list.Add(task)
    End Sub

    ''' <summary>
    ''' The Contains test makes removing a task that is already gone harmless.
    ''' </summary>
    Private Sub RemoveItem(task As ScheduledTask, list As ObservableCollection(Of ScheduledTask))
        If list.Contains(task) Then list.Remove(task)
    End Sub

    ''' <summary>
    ''' Uses the Windows Forms folder dialog; a cancelled dialog leaves Location unchanged, and any
    ''' exception is logged and shown.
    ''' </summary>
    Private Sub BrowseButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles BrowseButton.Click
        Try
            Dim dialog As New System.Windows.Forms.FolderBrowserDialog
            If dialog.ShowDialog() = Forms.DialogResult.OK Then
                CurrentTask.Location = dialog.SelectedPath
            End If
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessageLogError("Scheduled Task Save File Path", Utils.GetResource("ErrorSettingPath"), Me.Title, ex)
        End Try
    End Sub
    ''' <summary>
    ''' Does nothing when no task is loaded; otherwise it clears the saved path.
    ''' </summary>
    Private Sub DeletePathButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePathButton.Click
        If CurrentTask Is Nothing Then Exit Sub
        CurrentTask.Location = Nothing
    End Sub

    ''' <summary>
    ''' Typed delegates give Dispatcher.BeginInvoke a Delegate instance plus the task and list
    ''' arguments to pass to AddItem and RemoveItem.
    ''' </summary>
    Private Delegate Sub AddItemDelegate(task As ScheduledTask, list As ObservableCollection(Of ScheduledTask))
    Private Delegate Sub RemoveItemDelegate(task As ScheduledTask, list As ObservableCollection(Of ScheduledTask))

#End Region

End Class
