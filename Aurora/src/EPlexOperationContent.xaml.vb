' Lists the operations of the selected gateway or door in a DataGrid, reloading them from the view
' model every ten seconds while the grid is loaded. The control follows DataContext changes so
' that it listens only to the current view model's property changes. When the list is replaced it
' resets the sort to newest first, and it hides a column when a matching item is selected.
' Clicking a column header toggles a single-column sort that the control handles itself. A delete
' command, enabled only for the Master role, clears operations for the selected door or else
' through the view model.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Public Class EPlexOperationContent
    Public Shared DeleteOperationsCommand As New RoutedCommand
    Private _refreshTimer As System.Windows.Threading.DispatcherTimer
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

    End Sub
    ''' <summary>
    ''' Lazily created like the area view: the first read starts a 10-second timer whose ticks call
    ''' RefreshOperations.
    ''' </summary>
    Private ReadOnly Property RefreshTimer() As System.Windows.Threading.DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Threading.DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshOperations
                _refreshTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    Private Sub RefreshOperations(sender As Object, e As EventArgs)
        Dim vm As EPlexOperationViewModel = TryCast(DataContext, EPlexOperationViewModel)
        If vm IsNot Nothing Then
            vm.RefreshOperations()
        End If
    End Sub
    ''' <summary>
    ''' Ties polling to the grid's lifetime in the visual tree: the timer runs only while the grid
    ''' is loaded.
    ''' </summary>
    Private Sub OperationGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles OperationGridView.Loaded
        RefreshTimer.Start()
    End Sub

    Private Sub OperationGridView_Unloaded(sender As Object, e As RoutedEventArgs) Handles OperationGridView.Unloaded
        RefreshTimer.Stop()
    End Sub

    Private Sub EPlexOperationContent_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Detaches from the old view model before attaching to the new one, so a replaced view
        ' model can no longer drive this control or keep it referenced through its event.
        If TypeOf e.OldValue Is EPlexOperationViewModel Then RemoveHandler DirectCast(e.OldValue, EPlexOperationViewModel).PropertyChanged, AddressOf EPlexOperationViewModel_PropertyChanged
        If TypeOf e.NewValue Is EPlexOperationViewModel Then AddHandler DirectCast(e.NewValue, EPlexOperationViewModel).PropertyChanged, AddressOf EPlexOperationViewModel_PropertyChanged
    End Sub
    Private Sub EPlexOperationViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Operations" Then
            ' Queued with BeginInvoke so that the sort is applied on the UI thread after the new
            ' Operations collection has been bound, even when the event is raised from another
            ' thread.
            Me.Dispatcher.BeginInvoke(Sub()
                                          Dim SortRule = New System.ComponentModel.SortDescription("DateCreated", System.ComponentModel.ListSortDirection.Descending)
                                          OperationGridView.Items.SortDescriptions.Clear()
                                          OperationGridView.Items.SortDescriptions.Add(SortRule)
                                          ' Finds the column sorted by DateCreated so that its
                                          ' header arrow shows the descending order; if no column
                                          ' uses that path, only the sort is applied.
                                          Dim column = OperationGridView.Columns.Where(Function(x) x.GetValue(DataGridColumn.SortMemberPathProperty) = SortRule.PropertyName).FirstOrDefault()
                                          If column IsNot Nothing Then
                                              column.SortDirection = SortRule.Direction
                                          End If
                                      End Sub, System.Windows.Threading.DispatcherPriority.Normal)
        ElseIf e.PropertyName = "SelectedGateway" Then
            ' When a Gateway is selected the gateway column is collapsed; otherwise (nothing or
            ' another type selected) it is shown.
            If TypeOf (TryCast(DataContext, EPlexOperationViewModel).SelectedGateway) Is Gateway Then
                GatewayColumn.Visibility = Visibility.Collapsed
            Else
                GatewayColumn.Visibility = Visibility.Visible
            End If
        ElseIf e.PropertyName = "SelectedEPlexDoor" Then
            If TypeOf (TryCast(DataContext, EPlexOperationViewModel).SelectedEPlexDoor) Is EPlexDoor Then
                EPlexDoorColumn.Visibility = Visibility.Collapsed
            Else
                EPlexDoorColumn.Visibility = Visibility.Visible
            End If
        End If
    End Sub
    ''' <summary>
    ''' Replaces the DataGrid's built-in sorting so that only one sort description is ever active.
    ''' </summary>
    Private Sub OperationGridView_Sorting(sender As Object, e As DataGridSortingEventArgs)
        Dim gridView = TryCast(sender, DataGrid)
        If gridView IsNot Nothing Then
            Dim dataView = CollectionViewSource.GetDefaultView(gridView.ItemsSource)

            ' Left at its default value, Ascending, when the clicked column is not currently
            ' sorted.
            Dim direction As System.ComponentModel.ListSortDirection
            Dim sd As System.ComponentModel.SortDescription = dataView.SortDescriptions.Where(Function(sort) sort.PropertyName = e.Column.SortMemberPath).FirstOrDefault()
            ' FirstOrDefault returns an empty SortDescription whose PropertyName is Nothing when
            ' there is no match. The first click on a column therefore sorts ascending, a second
            ' click sorts descending, and a third sorts ascending again.
            If sd.PropertyName Is Nothing Then
            Else
                Select Case sd.Direction
                    Case System.ComponentModel.ListSortDirection.Ascending
                        direction = System.ComponentModel.ListSortDirection.Descending
                    Case System.ComponentModel.ListSortDirection.Descending
                        direction = System.ComponentModel.ListSortDirection.Ascending
                End Select
            End If
            ' Clearing drops any previous column's sort. For example, sorting by DateCreated and
            ' then clicking another column leaves only that column, ascending.
            dataView.SortDescriptions.Clear()
            dataView.SortDescriptions.Add(New System.ComponentModel.SortDescription(e.Column.SortMemberPath, direction))
            e.Column.SortDirection = direction
            ' Marks the event handled so the DataGrid does not apply its own sort on top of this
            ' one.
            e.Handled = True
        End If

    End Sub

    Private Sub IsMasterCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Then e.CanExecute = True Else e.CanExecute = False
    End Sub

    Private Sub DeleteOperationsCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            ' The view model is read late-bound from the sender's data context; if it is not an
            ' EPlexOperationViewModel, nothing is deleted.
            Dim vm = TryCast(sender.datacontext, EPlexOperationViewModel)
            If vm IsNot Nothing Then
                ' A selected door takes precedence: only its operations are deleted; without one,
                ' the view model's own delete runs.
                Dim door = TryCast(vm.SelectedEPlexDoor, EPlexDoor)
                If door IsNot Nothing Then
                    door.DeleteOperations()
                Else
                    vm.DeleteOperations()
                End If
            End If
        Catch ex As System.Security.SecurityException
            Dim msg = CStr(ResourceTools.LocalizationExtension.GetResource("DeleteOperations", Nothing))
            MessageBox.Show(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermission", Nothing), msg), msg, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("FailedToDeleteOperations", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("DeleteOperations", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

End Class
