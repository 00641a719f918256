Imports System.ComponentModel

''' <summary>
''' The main window's DataContext: whether the client is busy with a long task (such as a
''' database update) and the message shown meanwhile.
''' </summary>
Public Class ApplicationState
    Implements INotifyPropertyChanged

    Private _isBusy As Boolean
    Private _busyMessage As String = String.Empty

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property IsBusy As Boolean
        Get
            Return _isBusy
        End Get
        Set(value As Boolean)
            _isBusy = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("IsBusy"))
        End Set
    End Property

    Public Property BusyMessage As String
        Get
            Return _busyMessage
        End Get
        Set(value As String)
            _busyMessage = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("BusyMessage"))
        End Set
    End Property

End Class
