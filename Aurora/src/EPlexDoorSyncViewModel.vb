Imports System.ComponentModel

''' <summary>
''' One wireless door of the sync dialog (EPlexSyncViewModel): the door and whether to sync it.
''' </summary>
Class EPlexDoorSyncViewModel
    Implements INotifyPropertyChanged

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Door As EPlexDoor

    Public ReadOnly Property Name As String
        Get
            Return Door.Name
        End Get
    End Property

    Private _sync As Boolean
    Public Property Sync As Boolean
        Get
            Return _sync
        End Get
        Set(value As Boolean)
            _sync = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Sync"))
        End Set
    End Property

    Public Sub New(ByVal door As EPlexDoor)
        Me.Door = door
    End Sub

End Class
