' A WPF control that shows a view model's transactions sorted newest first and turns mouse-wheel
' turns into horizontal scrolling. When the DataContext changes, it moves its PropertyChanged
' subscription from the old view model to the new one. Each "Transactions" change re-applies a
' descending Date sort while the list's refresh is paused, and refresh resumes at Loaded
' dispatcher priority. Disposing disposes the view model and clears DataContext.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Public Class CredentialTransactionPhotosContent
    Implements IDisposable

    Private disposedValue As Boolean  ' To detect redundant calls

#Region "Public Methods"

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Private Sub OnlineTransactionsContent_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        ' CType requires the current principal to be a ValvivioPrincipal; People is refreshed only
        ' when it is set.
        If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
            CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People?.Refresh(False)
        End If
    End Sub

    Private Sub TransactionsListBox_PreviewMouseWheel(sender As Object, e As MouseWheelEventArgs)
        ' Wheel up (positive Delta) scrolls one line left and wheel down scrolls one line right.
        Dim scrollViewer = FindVisualChild(Of ScrollViewer)(CType(e.Source, Visual))
        If scrollViewer Is Nothing Then Exit Sub
        If e.Delta > 0 Then
            scrollViewer.LineLeft()
        Else
            scrollViewer.LineRight()
        End If
    End Sub

    ''' <summary>
    ''' Depth-first search in which each child is tested before its descendants and siblings go in
    ''' index order, so the first match wins; Nothing comes back when no match exists.
    ''' </summary>
    Private Function FindVisualChild(Of T As Visual)(visual As Visual) As T
        For i = 0 To VisualTreeHelper.GetChildrenCount(visual) - 1
            Dim child = CType(VisualTreeHelper.GetChild(visual, i), Visual)
            If child Is Nothing Then Continue For
            Dim result = TryCast(child, T)
            If result Is Nothing Then result = FindVisualChild(Of T)(child)
            If result IsNot Nothing Then Return result
        Next

        Return Nothing
    End Function

    Private Sub OnDataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim oldDataModel = TryCast(e.OldValue, CredentialTransactionPhotosViewModel)
        ' Unhooking the old view model stops it from calling into this control after it has been
        ' replaced.
        If oldDataModel IsNot Nothing Then RemoveHandler oldDataModel.PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
        Dim newDataModel = TryCast(e.NewValue, CredentialTransactionPhotosViewModel)
        If newDataModel IsNot Nothing Then AddHandler newDataModel.PropertyChanged, AddressOf OnlineTransactionsViewModel_PropertyChanged
    End Sub

    Private Sub OnlineTransactionsViewModel_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
        If e.PropertyName = "Transactions" Then
            ' Read after the change, so this is the new list, paused so the sort change below
            ' doesn't trigger a refresh of it.
            Dim oldTransactionsList = TryCast(CType(DataContext, CredentialTransactionPhotosViewModel).Transactions.SourceCollection, TransactionList)
            If oldTransactionsList IsNot Nothing Then
                oldTransactionsList.PauseRefresh()
            End If
            Dim sd As New SortDescription("Date", ListSortDirection.Descending)
            Dim dataView = System.Windows.Data.CollectionViewSource.GetDefaultView(TransactionsListBox.Items.SourceCollection)
            ' Clearing first leaves exactly one sort, Date descending.
            dataView.SortDescriptions.Clear()
            dataView.SortDescriptions.Add(sd)
            If oldTransactionsList IsNot Nothing Then
                ' Loaded priority defers the resume until pending layout work has run.
                Me.Dispatcher.BeginInvoke(Sub() oldTransactionsList.ResumeRefresh(),
                                      System.Windows.Threading.DispatcherPriority.Loaded)
            End If
        End If
    End Sub

#End Region

#Region "IDisposable methods"

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' DataContext must hold the view model here; setting it to Nothing then raises
                ' DataContextChanged, which removes the handler.
                Dim viewModel = CType(DataContext, CredentialTransactionPhotosViewModel)
                viewModel.Dispose()
                DataContext = Nothing
            End If
        End If
        ' Set for both paths so any later call does nothing.
        disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
