' Holds the state of a Telerik drag-and-drop operation: what is being dragged, what it is over,
' the drop position and an index. Changes go out through Telerik's ViewModelBase so bound views
' refresh. CurrentDraggedItems and CurrentDraggedItem share one backing field, so setting either
' one replaces the other.
Imports Telerik.Windows.Controls

Friend Class DropIndicationDetails
    Inherits Telerik.Windows.Controls.ViewModelBase

    Private _currentDraggedItem As Object
    Private _currentDraggedOverItem As Object
    Private _currentDropPosition As DropPosition
    Private _dropIndex As Integer

    ''' <summary>
    ''' Casts the shared field to List(Of Object); if a single non-list item was stored through
    ''' CurrentDraggedItem, the CType throws InvalidCastException. A Nothing field comes back as
    ''' Nothing.
    ''' </summary>
    Public Property CurrentDraggedItems As List(Of Object)
        Get
            Return CType(_currentDraggedItem, List(Of Object))
        End Get
        Set(value As List(Of Object))
            ' The test compares references, so assigning the same list instance raises nothing,
            ' and adding to or removing from the list is never announced. A change is announced
            ' under the name CurrentDraggedItem, so bindings to that name refresh.
            If _currentDraggedItem IsNot value Then
                _currentDraggedItem = value
                OnPropertyChanged("CurrentDraggedItem")
            End If
        End Set
    End Property

    Public Property CurrentDraggedItem As Object
        Get
            Return _currentDraggedItem
        End Get
        Set(value As Object)
            If _currentDraggedItem IsNot value Then
                _currentDraggedItem = value
                OnPropertyChanged("CurrentDraggedItem")
            End If
        End Set
    End Property


    Public Property CurrentDraggedOverItem As Object
        Get
            Return _currentDraggedOverItem
        End Get
        Set(value As Object)
            If _currentDraggedOverItem IsNot value Then
                _currentDraggedOverItem = value
                OnPropertyChanged("CurrentDraggedOverItem")
            End If
        End Set
    End Property


    Public Property CurrentDropPosition As DropPosition
        Get
            Return _currentDropPosition
        End Get
        Set(value As DropPosition)
            ' DropPosition is an enum compared by value, so notification fires only on a real
            ' change.
            If _currentDropPosition <> value Then
                _currentDropPosition = value
                OnPropertyChanged("CurrentDropPosition")
            End If
        End Set
    End Property

    Public Property DropIndex As Integer
        Get
            Return _dropIndex
        End Get
        Set(value As Integer)
            ' No change notification is raised here, so a view bound to DropIndex does not see
            ' updates made after binding.
            _dropIndex = value
        End Set
    End Property
End Class
