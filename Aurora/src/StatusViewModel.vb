Imports System.ComponentModel

''' <summary>
''' Base of the status widgets' view models: raises PropertyChanged for the names they pass, and
''' is disposed by its content when that unloads (it holds nothing to release).
''' </summary>
Friend MustInherit Class StatusViewModel
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
