Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

''' <summary>
''' Base dashboard pane. It cannot be pinned, has no context menu, and is disposed when it is
''' hidden.
''' </summary>
Public Class Widget
    Inherits RadPane
    Implements IDisposable

    Public Sub New()
        SetValue(CanUserPinProperty, False)
        SetValue(ContextMenuTemplateProperty, Nothing)
    End Sub

    Public Sub New(title As Object)
        Me.New()
        MyBase.Title = title

    End Sub

    ''' <summary>
    ''' The type needs a public parameterless constructor and must derive from UserControl, or the
    ''' cast fails.
    ''' </summary>
    Protected Sub SetTitle(usercontrol As Type) 'hosted usercontrol for title will be instantiated
        Dim t As UserControl = Activator.CreateInstance(usercontrol)
        Me.Title = t
    End Sub

    Protected Sub SetContent(usercontrol As Type) 'hosted usercontrol will be instantiated
        Dim t As UserControl = Activator.CreateInstance(usercontrol)
        MyBase.Content = t
    End Sub

    ''' <summary>
    ''' Any change of IsHidden, even back to False, removes and disposes the pane, so a hidden pane
    ''' is never reused.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(e As DependencyPropertyChangedEventArgs)
        If e.Property Is IsHiddenProperty Then
            Me.RemoveFromParent()
            Me.Dispose()
        End If
        MyBase.OnPropertyChanged(e)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If (disposing) Then
                ' Only content that implements IDisposable is released; the pane holds nothing
                ' else of its own.
                If TypeOf Content Is IDisposable Then
                    CType(Content, IDisposable).Dispose()
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub


    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
