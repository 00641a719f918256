' Drives a WPF view that lists transactions from an OnlineTransactionsViewModel, and also supplies
' a converter that shows each date in a site's time zone. When the DataContext changes, the
' control moves its PropertyChanged subscription from the old view model to the new one. A
' "Transactions" change pauses the list's refresh, queues a sort reset and then queues a resume,
' and the dispatcher priorities set the order of those steps. Column-header clicks go through a
' custom sorting handler that keeps PriorityNumber as the primary key. When the grid loads, the
' column order and the photo setting are copied from the view model and then bound two-way, so the
' user's later changes are written back to it.
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Windows.Controls.Primitives

Public Class OnlineTransactionsContent
    Implements IDisposable

    ''' <summary>
    ''' Guards Dispose(Boolean) so the view model is disposed at most once, however often Dispose is
    ''' called.
    ''' </summary>
    Private disposedValue As Boolean
    Private Sub Clear_Click(sender As Object, e As RoutedEventArgs) Handles Clear.Click
        ' Requires the DataContext to be an OnlineTransactionsViewModel, because it is assigned
        ' directly without a type check.
        Dim vm As OnlineTransactionsViewModel = DataContext

        If vm.Transactions IsNot Nothing Then
            ' Clears the TransactionList behind the collection view rather than the view, since an
            ' ICollectionView offers no Clear of its own.
            CType(vm.Transactions.SourceCollection, TransactionList).Clear()
        End If
    End Sub

    Private Sub OnlineTransactionsContent_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' Only refreshes People when both the thread's principal and its People are set, and
        ' passes False to Refresh.
        If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal) IsNot Nothing Then
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
                CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' This handler has no Handles clause, so it is attached from the markup. The sender is used
    ''' late-bound, so it must expose a Source property.
    ''' </summary>
    Private Sub PhotoControls_MouseDown(sender As Object, e As MouseButtonEventArgs)
        FullSizeImage.Source = sender.Source
        ' Toggles the popup: one click shows the clicked photo full size and the next click closes
        ' it. The source is reassigned on every click.
        FullSizeImagePopup.IsOpen = Not FullSizeImagePopup.IsOpen
    End Sub

    ''' <summary>
    ''' IsChecked is bound to the view model's ShowPhoto in TransactionGridView_Loaded, so a
    ''' restored setting also fires these handlers and sets the column's visibility.
    ''' </summary>
    Private Sub ShowPhotosCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles ShowPhotosCheckBox.Checked
        PhotoColumn.Visibility = Windows.Visibility.Visible
    End Sub
    Private Sub ShowPhotosCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles ShowPhotosCheckBox.Unchecked
        PhotoColumn.Visibility = Windows.Visibility.Collapsed
    End Sub

    ''' <summary>
    ''' Detaching from the old view model means only the current DataContext can drive this control,
    ''' and the old view model keeps no reference to it.
    ''' </summary>
    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If TypeOf e.OldValue Is OnlineTransactionsViewModel Then
            RemoveHandler CType(e.OldValue, OnlineTransactionsViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
        End If
        If TypeOf e.NewValue Is OnlineTransactionsViewModel Then
            AddHandler CType(e.NewValue, OnlineTransactionsViewModel).PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
        End If
    End Sub

    Private Sub OnlineTransactionsViewModel_PropertyChanged(sender As Object, e As Global.System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Transactions" Then

            ' Requires the DataContext to be set and its Transactions to be non-null. TryCast
            ' yields Nothing when the source collection is not a TransactionList.
            Dim tList = TryCast(CType(DataContext, OnlineTransactionsViewModel).Transactions.SourceCollection, TransactionList)

            If tList IsNot Nothing Then
                ' Refresh is paused here and resumed only in a later dispatcher callback, so the
                ' sort descriptions are rebuilt while the list is not refreshing.
                tList.PauseRefresh()
            End If

            ' Deferred at Normal priority, so the sort is reset after the current change
            ' notification has finished.
            Dispatcher.BeginInvoke(
                Sub()
                    Dim timeSortDesc As New SortDescription("Date", ComponentModel.ListSortDirection.Descending)

                    'Its important to clear the previous sort descriptions BEFORE
                    'adding a new one. Otherwise, the ListCollectionView begins sorts
                    'on every property changed event (redundantly) such as IsChecked
                    'during the time a Clear sort descriptions operation is in effect
                    'for these other property changed events, the Priority Number is
                    'cleared and you get unsorted groups based on the property change
                    'instead of on the Priority Number, because its not in affect at
                    'the time.

                    TransactionGridView.Items.SortDescriptions.Clear()

                    ' PriorityNumber is the primary key and Date descending breaks ties within
                    ' each priority.
                    TransactionGridView.Items.SortDescriptions.Add(New SortDescription("PriorityNumber", ComponentModel.ListSortDirection.Ascending))
                    TransactionGridView.Items.SortDescriptions.Add(timeSortDesc)

                    ' Adding SortDescriptions directly does not update the header arrows, so the
                    ' column whose SortMemberPath is "Date" gets its SortDirection set by hand.
                    Dim c = TransactionGridView.Columns.Where(Function(x) x.GetValue(DataGridColumn.SortMemberPathProperty) = timeSortDesc.PropertyName).FirstOrDefault
                    If c IsNot Nothing Then c.SortDirection = timeSortDesc.Direction
                End Sub, Windows.Threading.DispatcherPriority.Normal)


            If tList IsNot Nothing Then
                ' Loaded priority is lower than Normal, so the resume runs only after the queued
                ' sort has been applied.
                Dispatcher.BeginInvoke(
                    Sub()
                        tList.ResumeRefresh()
                    End Sub, Windows.Threading.DispatcherPriority.Loaded)
            End If
        ElseIf e.PropertyName = "SelectedSite" Then
            ' The Site column is hidden only when SelectedSite is a Site instance. Any other
            ' value, including Nothing, shows the column.
            If TypeOf TryCast(DataContext, OnlineTransactionsViewModel).SelectedSite Is Site Then
                SiteColumn.Visibility = Windows.Visibility.Collapsed
            Else
                SiteColumn.Visibility = Windows.Visibility.Visible
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting DataContext to Nothing raises DataContextChanged, whose handler removes this
    ''' control's PropertyChanged subscription from the disposed view model. The flag is set even
    ''' when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                CType(Me.DataContext, OnlineTransactionsViewModel).Dispose()
                Me.DataContext = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Handles header clicks itself, and every path that reaches the sort marks the event as
    ''' handled. Example: if Date is sorted Descending, a click on Date switches it to Ascending. A
    ''' first click on a column that is not in the sort leaves prevDirection at its default,
    ''' Ascending.
    ''' </summary>
    Private Sub TransactionGridView_Sorting(sender As Object, e As DataGridSortingEventArgs)
        Dim dg = TryCast(sender, DataGrid)

        If dg IsNot Nothing Then

            'We don't want to sort by the Photo column because the photos are invisible, so it doesn't do anything
            'No action is taken, the sort order is not reversed
            If e.Column.SortMemberPath = "Photo" Then
                e.Handled = True
                Return
            End If

            ' Sorts through the default view of the ItemsSource, which is the same view the grid's
            ' Items reflect.
            Dim myCollectionView As ICollectionView = CollectionViewSource.GetDefaultView(dg.ItemsSource)

            'Reverse Sort Order
            Dim prevDirection As ComponentModel.ListSortDirection
            ' SortDescription is a structure, so when nothing matches FirstOrDefault returns a
            ' default whose PropertyName is Nothing. The next test relies on that.
            Dim s = myCollectionView.SortDescriptions.FirstOrDefault(Function(sd) sd.PropertyName = e.Column.SortMemberPath)

            If s.PropertyName IsNot Nothing Then
                Select Case s.Direction
                    Case ComponentModel.ListSortDirection.Ascending : prevDirection = ComponentModel.ListSortDirection.Descending
                    Case ComponentModel.ListSortDirection.Descending : prevDirection = ComponentModel.ListSortDirection.Ascending
                End Select
            End If

            ' Rebuilding from scratch keeps PriorityNumber as the primary key and leaves just one
            ' secondary column, dropping any key from an earlier click.
            myCollectionView.SortDescriptions.Clear()

            myCollectionView.SortDescriptions.Add(New SortDescription("PriorityNumber", ComponentModel.ListSortDirection.Ascending))

            myCollectionView.SortDescriptions.Add(New SortDescription(e.Column.SortMemberPath, prevDirection))

            ' The default sorting is suppressed, so the header arrow has to be set explicitly to
            ' match the new direction.
            e.Column.SortDirection = prevDirection

            'Deny the system's sort order change
            e.Handled = True
        End If
    End Sub

    Private Sub TransactionGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles TransactionGridView.Loaded
        Dim vm = TryCast(DataContext, OnlineTransactionsViewModel)
        If vm IsNot Nothing Then
            ' Restores the saved column order before the bindings are created, so the stored
            ' indexes are applied first and do not start out overwritten by the markup's order.
            PhotoColumn.DisplayIndex = vm.PhotoDisplayIndex
            DeviceColumn.DisplayIndex = vm.DeviceDisplayIndex
            CredentialColumn.DisplayIndex = vm.CredentialDisplayIndex
            PersonColumn.DisplayIndex = vm.PersonDisplayIndex
            TypeColumn.DisplayIndex = vm.TypeDisplayIndex
            DateColumn.DisplayIndex = vm.DateDisplayIndex
            PanelColumn.DisplayIndex = vm.PanelDisplayIndex
            SiteColumn.DisplayIndex = vm.SiteDisplayIndex
        End If

        ' Source is fixed to the grid's DataContext at load time, so these bindings keep pointing
        ' at that object even if the DataContext later changes. TwoWay writes the user's column
        ' drags back to the view model.
        BindingOperations.SetBinding(PhotoColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("PhotoDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(DeviceColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("DeviceDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(CredentialColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("CredentialDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(PersonColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("PersonDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })


        BindingOperations.SetBinding(TypeColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("TypeDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(DateColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("DateDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(PanelColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("PanelDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        BindingOperations.SetBinding(SiteColumn, DataGridColumn.DisplayIndexProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("SiteDisplayIndex"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

        ' The photo setting is saved and restored through the view model as the column order is.
        BindingOperations.SetBinding(ShowPhotosCheckBox, CheckBox.IsCheckedProperty,
                                     New Binding() With {
                                        .Path = New PropertyPath("ShowPhoto"),
                                        .Source = TransactionGridView.DataContext,
                                        .Mode = BindingMode.TwoWay
                                     })

    End Sub
End Class


''' <summary>
''' Takes values(0) as a TimeZoneInfo and values(1) as a date, and returns the date as text shifted
''' into that zone. It returns Nothing when either value is missing or unset.
''' </summary>
Public Class DateTimeConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As Globalization.CultureInfo) As Object Implements IMultiValueConverter.Convert
        If values(1) IsNot Nothing AndAlso values(1) IsNot DependencyProperty.UnsetValue AndAlso values(0) IsNot Nothing AndAlso values(0) IsNot DependencyProperty.UnsetValue Then
            ' TryCast yields Nothing when values(0) is not a TimeZoneInfo.
            Dim timeZone As TimeZoneInfo = TryCast(values(0), TimeZoneInfo)
            Dim value As Date = CDate(values(1))

            ' Both branches apply the same zone shift and differ only in the output format. This
            ' branch uses Utils.DateFormatWithMilliseconds.
            If SoftwareRegistration.IsAmazonLicense Then
                ' The time is shifted from the machine's zone into the site's zone using the
                ' offsets in effect at the event's date. For example, a site at UTC+2 viewed on a machine at UTC-5
                ' adds 7 hours.
                Return value.Add(timeZone.GetUtcOffset(value.ToUniversalTime()) - TimeZoneInfo.Local.GetUtcOffset(value.ToUniversalTime())).ToString(Utils.DateFormatWithMilliseconds())
            Else
                ' Uses the default Date.ToString format of the current culture, so no milliseconds
                ' are shown.
                Return value.Add(timeZone.GetUtcOffset(value.ToUniversalTime()) - TimeZoneInfo.Local.GetUtcOffset(value.ToUniversalTime())).ToString
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' The binding is one-way only: a formatted date is never parsed back into a zone and a time.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As Globalization.CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
