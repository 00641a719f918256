Namespace Commands
''' <summary>
''' This is an ICommand over delegates. Without a canExecute predicate, the command is always
''' enabled.
''' </summary>
Class RelayCommand
    Implements System.Windows.Input.ICommand

    ''' <summary>
    ''' Set once by the constructor, which rejects Nothing, so Execute can call it without a null
    ''' check.
    ''' </summary>
    Private _execute As Action(Of Object)
    Private _canExecute As Predicate(Of Object)

    Public Sub New(execute As Action(Of Object))
        Me.New(execute, Nothing)
    End Sub

    Public Sub New(execute As Action(Of Object), canExecute As Predicate(Of Object))
        ' execute is required. canExecute may be Nothing.
        If execute Is Nothing Then Throw New ArgumentNullException("Missing argument 'execute'.")

        _execute = execute
        _canExecute = canExecute
    End Sub

    ''' <summary>
    ''' Handlers are not kept here; they are attached to CommandManager.RequerySuggested, so WPF
    ''' re-queries CanExecute whenever the command manager suggests it.
    ''' </summary>
    Public Custom Event CanExecuteChanged As System.EventHandler Implements System.Windows.Input.ICommand.CanExecuteChanged
        AddHandler(value As System.EventHandler)
            AddHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End AddHandler
        RemoveHandler(value As System.EventHandler)
            RemoveHandler System.Windows.Input.CommandManager.RequerySuggested, value
        End RemoveHandler
        RaiseEvent(sender As Object, e As System.EventArgs)
            ' Raising does not call handlers directly; it asks CommandManager to raise
            ' RequerySuggested, which reaches every command hooked to it, not only this one.
            System.Windows.Input.CommandManager.InvalidateRequerySuggested()
        End RaiseEvent
    End Event

    <System.Diagnostics.DebuggerStepThrough()>
    Public Function CanExecute(parameter As Object) As Boolean Implements System.Windows.Input.ICommand.CanExecute
        Return _canExecute Is Nothing OrElse _canExecute(parameter)
    End Function

    Public Sub Execute(parameter As Object) Implements System.Windows.Input.ICommand.Execute
        ' The delegate runs whether or not CanExecute returns True for the same parameter.
        _execute(parameter)
    End Sub
End Class
End Namespace
