''' <summary>
''' Event data holding the door group before and after a change; the constructor fills both, and the
''' properties stay writable afterwards.
''' </summary>
Public Class BESTDoorGroupChangedEventArgs : Inherits EventArgs

    Private _newDoorGroup As BestDoorGroup
    Private _oldDoorGroup As BestDoorGroup

    Public Property oldDoorGroup() As BestDoorGroup
        Get
            Return _oldDoorGroup
        End Get
        Set(ByVal value As BestDoorGroup)
            _oldDoorGroup = value
        End Set
    End Property
    Public Property NewDoorGroup() As BestDoorGroup
        Get
            Return _newDoorGroup
        End Get
        Set(ByVal value As BestDoorGroup)
            _newDoorGroup = value
        End Set
    End Property

    ''' <summary>
    ''' Arguments run old group first, then new group.
    ''' </summary>
    Public Sub New(ByVal oldGroup As BestDoorGroup, ByVal newGroup As BestDoorGroup)
        _oldDoorGroup = oldGroup
        _newDoorGroup = newGroup
    End Sub

End Class
