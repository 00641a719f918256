''' <summary>
''' Represents one undoable step as an array of PropertyStateMomento records. Each record holds the
''' object that was changed, its parent, and the arrays of property names, original values and new
''' values. StateManager builds these records and stores them on its stacks. StateMomentoEventArgs
''' carries a step to the Undoer and ReDoer delegates, which read these arrays to revert or reapply
''' the values.
''' </summary>
Public Class StateMomento
    Private _propertyStates As PropertyStateMomento()
    Public ReadOnly Property PropertyStates As PropertyStateMomento()
        Get
            Return _propertyStates
        End Get
    End Property

    Public Sub New(ByVal states As PropertyStateMomento())
        ' The array is stored by reference, so later changes made to it through PropertyStates
        ' show through.
        _propertyStates = states
    End Sub
End Class

Public Class PropertyStateMomento
    Private _objectEffected As Object, _parent As Object, _propertyNames As String(), _originalValues As Object(), _newValues As Object()
    Public ReadOnly Property PropertyNames As String()
        Get
            Return _propertyNames
        End Get
    End Property
    Public ReadOnly Property OriginalValues As Object()
        Get
            Return _originalValues
        End Get
    End Property
    Public ReadOnly Property NewValues As Object()
        Get
            Return _newValues
        End Get
    End Property
    ''' <summary>
    ''' Only the affected object can be reassigned after construction; the parent and the three
    ''' arrays stay fixed.
    ''' </summary>
    Public Property ObjectEffected As Object
        Get
            Return _objectEffected
        End Get
        Set(value As Object)
            _objectEffected = value
        End Set
    End Property
    Public ReadOnly Property Parent As Object
        Get
            Return _parent
        End Get
    End Property

    ''' <summary>
    ''' The arrays are kept by reference and are not copied.
    ''' </summary>
    Public Sub New(ByVal objectEffected As Object, ByVal parent As Object, ByVal propertyNames As String(), ByVal originalValues As Object(), ByVal newValues As Object())
        _objectEffected = objectEffected
        _parent = parent
        _propertyNames = propertyNames
        _originalValues = originalValues
        _newValues = newValues
    End Sub
End Class

Public Class StateMomentoEventArgs
    Inherits EventArgs
    Public Property StateMomento As StateMomento
    Public Sub New(stateInfo As StateMomento)
        StateMomento = stateInfo
    End Sub
End Class
