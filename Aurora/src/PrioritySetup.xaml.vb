' Code-behind for a setup page that lists, adds, deletes, sorts and saves the priorities of one
' site. `Initialize` wraps the site in a `SiteViewModel` that becomes the `DataContext`, and every
' handler reads the priorities collection back from it. Add, delete and save each check the
' database connection first, then run the collection operation and turn the known exception types
' into localized message boxes. Leaving the page goes through `NavigationService_Navigating`,
' which calls `ConfirmExit`, which may in turn call `Save`.
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class PrioritySetup
    Implements ComponentModel.INotifyPropertyChanged, IAuroraSetupControl

    ''' <summary>
    ''' Created with this page as its owner, so the shared setup-page logic (such as the site list's
    ''' selection handling) works against this control.
    ''' </summary>
    Public ReadOnly Property PageManager As New AuroraSetupPageManager With {.Owner = Me} Implements IAuroraSetupControl.PageManager
    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The navigation hook is added here rather than in the constructor because `NavigationService`
    ''' is only reachable once the page is hosted; the handler removes itself after a confirmed
    ''' exit.
    ''' </summary>
    Private Sub PrioritySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        AddHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        AddButton.Focus()
    End Sub
    ''' <summary>
    ''' Forces the visibility and enabled bindings of the add button, grid, delete column and each
    ''' row to re-read their sources, so they reflect the current user's state when the page loads.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
        PriorityGridView.GetBindingExpression(VisibilityProperty).UpdateTarget()
        If TypeOf PriorityGridView.ItemsSource Is IEnumerable Then
            For Each item In CType(PriorityGridView.ItemsSource, IEnumerable)
                ' `ContainerFromItem` returns `Nothing` for items without a generated row (for
                ' example, virtualized rows off screen), so only rows that exist are refreshed.
                Dim tableRow As GridViewRow = TryCast(PriorityGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If tableRow IsNot Nothing Then
                    tableRow.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        DeleteButtonColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        ' Checked before the try block so a known lost connection gives the specific add-failure
        ' message without trying to create anything.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            ' `Create` on the site's priorities collection produces the new entry; a
            ' `SecurityException` from it is reported as a missing add permission.
            Dim siteVm = CType(DataContext, SiteViewModel)
            If siteVm IsNot Nothing Then siteVm.Site.Priorities.Create()
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), Utils.GetResource("Priority")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim errMsg = GetResource("AddError")
            ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Wired from XAML rather than with `Handles`; `sender` is the row's delete button, whose
    ''' `DataContext` is the priority of that row.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)

        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If


        ' The `Delete-Priorities` role is checked up front, so a user without it is refused before
        ' any confirmation dialog appears.
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Delete-Priorities") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("Priority")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            ' Late-bound read of `sender.DataContext`; if it is not a `Priority`, the cast throws
            ' and the final catch logs it as a delete error.
            Dim selectedPriority As Priority = sender.DataContext
            If selectedPriority Is Nothing Then Exit Sub
            ' The first confirmation names the priority; cancelling here ends the click with no
            ' change.
            If Not HelperFunctions.ConfirmDelete(Utils.GetResource("Priority"), selectedPriority.Name, Title, True) Then Exit Sub

            ' An assigned priority needs a second warning whose default button is No, so pressing
            ' Enter keeps it.
            If selectedPriority.IsAssigned Then
                Dim result = MessageBox.Show(GetResource("AssignedPriorityDeleteConfirmation"), Title, MessageBoxButton.YesNo, MessageBoxImage.Error, MessageBoxResult.No)
                If result = MessageBoxResult.Yes Then
                    Dim siteVm = CType(DataContext, SiteViewModel)
                    If siteVm IsNot Nothing Then siteVm.Site.Priorities.Remove(selectedPriority)
                End If
            Else
                Dim siteVm = CType(DataContext, SiteViewModel)
                If siteVm IsNot Nothing Then siteVm.Site.Priorities.Remove(selectedPriority)
            End If
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("Priority")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            ' An `InvalidOperationException` from `Remove` carries a message that is shown to the
            ' user as it is.
            MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim errMsg = GetResource("DeleteError")
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Replaces the grid's built-in sorting for the `Sound` column only; other columns fall through
    ''' and sort normally.
    ''' </summary>
    Private Sub PriorityGridView_Sorting(sender As Object, e As Telerik.Windows.Controls.GridViewSortingEventArgs) Handles PriorityGridView.Sorting

        If e.Column.UniqueName = "Sound" Then

            e.Cancel = True ' meaning no sorting is applied

            ' Finds the descriptor already attached to the Sound column, if any; its presence and
            ' direction decide the next state in the cycle none → ascending → descending → none.
            Dim soundSortDescriptors = From d In PriorityGridView.SortDescriptors.OfType(Of ColumnSortDescriptor)() Where d.Column Is PriorityGridView.Columns(e.Column.UniqueName)
            Dim sortDescriptor = (From d In soundSortDescriptors Select d).FirstOrDefault()
            If sortDescriptor Is Nothing Then
                ' no sortDescriptor, add a new one
                If Not e.IsMultipleColumnSorting Then
                    ' A plain click sorts by Sound alone, so descriptors of other columns are
                    ' dropped; with multi-column sorting they are kept and Sound is appended.
                    PriorityGridView.SortDescriptors.Clear()
                End If
                Dim res = New ColumnSortDescriptor() With {
                    .Column = PriorityGridView.Columns(e.Column.UniqueName)
                }
                res.SortDirection = ComponentModel.ListSortDirection.Ascending
                Dim newSortDescriptor = res

                PriorityGridView.SortDescriptors.Add(newSortDescriptor)
                ' The column's header state is set by hand because the cancelled event no longer
                ' updates it.
                e.Column.SortingState = Telerik.Windows.Controls.SortingState.Ascending
            Else
                ' sortDescriptor exists
                ' does it have a ListSortDirection?
                If sortDescriptor.SortDirection = ComponentModel.ListSortDirection.Ascending Then
                    sortDescriptor.SortDirection = ComponentModel.ListSortDirection.Descending
                    e.Column.SortingState = Telerik.Windows.Controls.SortingState.Descending
                Else
                    ' after descending comes no sort
                    PriorityGridView.SortDescriptors.Remove(sortDescriptor)
                    ' Removing the descriptor, rather than setting a direction, is what returns
                    ' the column to unsorted.
                    e.Column.SortingState = Telerik.Windows.Controls.SortingState.None
                End If
            End If


        End If

    End Sub

    ''' <summary>
    ''' Returns `True` only when the collection saved without an exception; connection loss, a
    ''' missing `Edit-Priorities` role, validation errors and caught save failures all show a
    ''' message and return `False`.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save

        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Priorities") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Utils.GetResource("Priority")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim parentWindow = Window.GetWindow(Me)

        Dim result = False
        Dim site = TryCast(DataContext, SiteViewModel).Site
        If site Is Nothing Then
            ' `Nothing` returned from a Boolean function becomes `False`.
            Return Nothing
        End If
        Dim errMsgsToDisplay As New List(Of String)
        Dim invalidPropertyErrors As New List(Of ValvivioValidationError)
        If site.Priorities IsNot Nothing Then
            ' Uses `Or`, not `OrElse`, so both checks always run: the UI pass fills
            ' `errMsgsToDisplay` and the model pass fills `invalidPropertyErrors`, and both lists
            ' are needed below.
            If Not ValidationHelper.IsValid(Root, errMsgsToDisplay) Or Not site.Priorities.Validate(invalidPropertyErrors) Then
                'Revalidate
                ValidationHelper.RevalidateBindings(Root, invalidPropertyErrors)

                'Getting message box content
                For Each invalidPropertyError In invalidPropertyErrors
                    Dim errMsg As String = Nothing
                    Dim instance As Object = invalidPropertyError.Instance
                    ' Late-bound: uses the instance's `Name` when it has a non-blank one, else its
                    ' type name, e.g. a priority named `High` with error `Required` gives `High:
                    ' Required`.
                    If instance.GetType.GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(instance.Name) Then
                        errMsg = $"{instance.Name}: {invalidPropertyError.ErrorMessage}"
                    Else
                        errMsg = $"{instance.GetType.Name}: {invalidPropertyError.ErrorMessage}"
                    End If
                    ' Skips messages already listed, so two identical errors produce one line in
                    ' the combined box.
                    If Not errMsgsToDisplay.Contains(errMsg) Then errMsgsToDisplay.Add(errMsg)
                Next

                'Show single message box
                Dim msg = New Text.StringBuilder
                ' All collected errors go into one message box, one per line, instead of one box
                ' per error.
                For Each err As String In errMsgsToDisplay
                    msg.AppendLine(err)
                Next
                MessageBox.Show(msg.ToString, Utils.GetResource("Priority"), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    site.Priorities.Save()
                    result = True
                Catch ex As Security.SecurityException
                    MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), Utils.GetResource("Priority")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioValidationException
                    ' Errors found only by the save itself are pushed back to the bindings so the
                    ' offending fields are marked, just as in the pre-save validation.
                    ValidationHelper.RevalidateBindings(Root, ex.InvalidPropertyErrors)
                    MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioConcurrencyException
                    Dim concurrencyExceptionTitle As String = LocalizationExtension.GetResource("ConcurrencyExceptionTitle")
                    Dim concurrencyExceptionMessage As String = LocalizationExtension.GetResource("ConcurrencyExceptionMessage")

                    ' No refreshes the collection with `False` and returns `False`; Yes refreshes
                    ' with `True` and retries `Save` recursively, so the outcome of that retry
                    ' becomes the result.
                    If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        site.Priorities.Refresh(False)
                    Else
                        site.Priorities.Refresh(True)
                        result = Save()
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim errMsg = GetResource("SaveError")
                    ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
                    MessageBox.Show(errMsg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

            End If

        End If

        Return result

    End Function

    ''' <summary>
    ''' Only refreshes when the view model has a site with a priorities collection.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim site = TryCast(DataContext, SiteViewModel).Site
        If site IsNot Nothing Then
            If site.Priorities IsNot Nothing Then
                site.Priorities.Refresh(True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' `True` means the page may be left. Unchanged data or a No answer gives `True`, Yes gives
    ''' whatever `Save` returns, and Cancel or closing the box gives `False`.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit

        Dim result = True
        Dim siteVm = TryCast(DataContext, SiteViewModel)
        If siteVm IsNot Nothing Then
            Dim site As Site = siteVm.Site
            If site IsNot Nothing Then
                If site.Priorities IsNot Nothing Then
                    If site.Priorities.WasModified Then
                        Dim selectedResult = MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                        Select Case selectedResult
                            Case MessageBoxResult.Yes
                                ' A failed save makes `ConfirmExit` return `False`, so the user
                                ' stays on the page with the edits intact.
                                Using New WaitCursor
                                    result = Save()
                                End Using

                            Case MessageBoxResult.No
                                Using New WaitCursor
                                    ' Discarding edits leaves `result` at `True`, so navigation
                                    ' continues.
                                    site.Priorities.RejectChanges()
                                End Using

                            Case Else
                                result = False
                        End Select
                    End If
                End If
            End If
        End If
        Return result

    End Function

    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        ' Every other member reads the site back from this view model, so this must run before the
        ' page is used.
        DataContext = New SiteViewModel(site)
        ' Selecting the site in the listing may raise `SitesListing_SelectionChanged`, which hands
        ' the change to `PageManager`.
        SitesListing.SelectedItem = site
    End Sub

    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        PageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' A lost connection always cancels navigation, as does a `ConfirmExit` of `False`. Only a
        ' confirmed exit unsubscribes, which stops a later navigation from asking again for a page
        ' already left.
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler Me.NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
End Class
