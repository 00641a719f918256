Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading

Namespace HelperClasses

    ''' <summary>
    ''' An ObservableCollection that may be changed from any thread. Change notifications are raised
    ''' on the synchronization context (the UI thread) that created the collection.
    ''' </summary>
    Public Class MTObservableCollection(Of T)
        Inherits ObservableCollection(Of T)

        Private ReadOnly _context As SynchronizationContext = SynchronizationContext.Current

        ''' <summary>
        ''' The lists write "For Each item In Items"; this keeps the name Item from binding to the
        ''' inherited indexer inside them, so that item is the loop's own variable. The indexer is
        ''' still the default property, and Item(index) still works from outside.
        ''' </summary>
        Protected Shadows Class Item
        End Class

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal collection As IEnumerable(Of T))
            MyBase.New(collection)
        End Sub

        Protected Overrides Sub OnCollectionChanged(ByVal e As NotifyCollectionChangedEventArgs)
            If _context Is Nothing OrElse SynchronizationContext.Current Is _context Then
                MyBase.OnCollectionChanged(e)
            Else
                _context.Send(Sub(state) MyBase.OnCollectionChanged(e), Nothing)
            End If
        End Sub

        Protected Overrides Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
            If _context Is Nothing OrElse SynchronizationContext.Current Is _context Then
                MyBase.OnPropertyChanged(e)
            Else
                _context.Send(Sub(state) MyBase.OnPropertyChanged(e), Nothing)
            End If
        End Sub

    End Class

End Namespace
