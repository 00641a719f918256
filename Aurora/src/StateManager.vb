' Keeps undo and redo history as two stacks of StateMomento steps and hands each step to
' caller-supplied delegates, which do the actual reverting or reapplying. Adding a step pushes it
' onto the undo stack and clears redo. Undo and Redo move the top step across to the other stack
' before calling the delegate. PropertyChanged fires for CanUndo or CanRedo only when that value
' may have flipped, so bound controls update without extra notifications.
Imports System.ComponentModel
Public Class StateManager
    Implements INotifyPropertyChanged
    Private _undoHistory As Stack(Of StateMomento), _redoHistory As Stack(Of StateMomento)
    Private undoMethod As Undoer, redoMethod As ReDoer
    Public Delegate Sub Undoer(e As StateMomentoEventArgs)
    Public Delegate Sub ReDoer(e As StateMomentoEventArgs)
    ''' <summary>
    ''' Stack enumeration runs from top to bottom, so the most recent step comes first in the list.
    ''' </summary>
    Friend ReadOnly Property UndoItems As List(Of StateMomento)
        Get
            Return _undoHistory.ToList()
        End Get
    End Property

    Friend ReadOnly Property RedoItems As List(Of StateMomento)
        Get
            Return _redoHistory.ToList()
        End Get
    End Property

    Public ReadOnly Property CanUndo As Boolean
        Get
            Return _undoHistory.Count > 0
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return _redoHistory.Count > 0
        End Get
    End Property
    ''' <summary>
    ''' These cached event args are reused for every notification.
    ''' </summary>
    Private CanUndoChangedEventArgs As New PropertyChangedEventArgs("CanUndo")
    Private CanRedoChangedEventArgs As New PropertyChangedEventArgs("CanRedo")
    Public Sub New(undoer As Undoer, redoer As ReDoer)
        undoMethod = undoer
        redoMethod = redoer
        _undoHistory = New Stack(Of StateMomento)
        _redoHistory = New Stack(Of StateMomento)
    End Sub

    Public Sub Add(item As Object, parent As Object, propertyNames As String(), originalValues As Object(), newValues As Object())
        Dim couldUndo As Boolean = _undoHistory.Count > 0
        Dim couldRedo As Boolean = _redoHistory.Count > 0
        ' A new edit invalidates the redo branch. CanRedo is raised only if redo held items
        ' before, and CanUndo only if undo was empty before.
        _redoHistory.Clear()
        _undoHistory.Push(New StateMomento({New PropertyStateMomento(item, parent, propertyNames, originalValues, newValues)}))
        If couldRedo Then
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If
        If Not couldUndo Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        End If
    End Sub

    Public Sub Add(ParamArray states As PropertyStateMomento())
        Dim couldUndo As Boolean = _undoHistory.Count > 0
        Dim couldRedo As Boolean = _redoHistory.Count > 0
        _redoHistory.Clear()
        _undoHistory.Push(New StateMomento(states))
        If couldRedo Then
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If
        If Not couldUndo Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        End If
    End Sub
    Public Sub Undo()
        If _undoHistory.Count > 0 Then
            Dim state As StateMomento = _undoHistory.Pop()
            Dim hadRedo As Boolean = _redoHistory.Count > 0
            ' The step moves to redo before the delegate runs, so both stacks are already updated
            ' when the undo logic executes. Example: with one undo step and an empty redo stack,
            ' both CanUndo and CanRedo are raised.
            _redoHistory.Push(state)
            If state IsNot Nothing AndAlso undoMethod IsNot Nothing Then
                undoMethod(New StateMomentoEventArgs(state))
            End If
            If _undoHistory.Count = 0 Then
                RaisePropertyChanged(CanUndoChangedEventArgs)
            End If
            If Not hadRedo Then
                RaisePropertyChanged(CanRedoChangedEventArgs)
            End If
        End If
    End Sub

    Public Sub Redo()
        If _redoHistory.Count > 0 Then
            Dim state As StateMomento = _redoHistory.Pop()
            Dim hadUndo As Boolean = _undoHistory.Count > 0
            _undoHistory.Push(state)
            If state IsNot Nothing AndAlso redoMethod IsNot Nothing Then
                redoMethod(New StateMomentoEventArgs(state))
            End If
            If _redoHistory.Count = 0 Then
                RaisePropertyChanged(CanRedoChangedEventArgs)
            End If
            If Not hadUndo Then
                RaisePropertyChanged(CanUndoChangedEventArgs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clears the Undo/Redo History
    ''' </summary>
    Public Sub Clear()
        _undoHistory.Clear()
        _redoHistory.Clear()
        ' Raises both notifications even if the stacks were already empty.
        RaisePropertyChanged(CanRedoChangedEventArgs)
        RaisePropertyChanged(CanUndoChangedEventArgs)
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub RaisePropertyChanged(e As PropertyChangedEventArgs)
        RaiseEvent PropertyChanged(Me, e)
    End Sub

End Class
