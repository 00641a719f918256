' Base view model for dialogs. The Cancel and Close commands record the outcome in WasCancelled,
' set DialogResult when Parent is a Window, and then raise CloseWindow so the hosting view can
' close itself. WasCancelled starts True, so a dialog shut without either command reads as
' cancelled.
Imports System.Windows
Imports Valvivio.Commands

Friend MustInherit Class DialogViewModel
    Public Event CloseWindow()

    Public Property Cancel As RelayCommand = New RelayCommand(Sub() CancelChoice())
    Public Property Close As RelayCommand = New RelayCommand(Sub() CloseChoice())
    Private _parent As UIElement

    Public Property Parent As UIElement
        Get
            Return _parent
        End Get
        Set(value As UIElement)
            If Equals(value, _parent) Then Return
            _parent = value
        End Set
    End Property

    Public Sub RaiseCloseWindow()
        RaiseEvent CloseWindow()
    End Sub
    Private Sub CancelChoice()
        If TypeOf (Parent) Is Window Then
            ' Setting DialogResult on a window shown with ShowDialog also closes it and passes the
            ' value back to the caller.
            DirectCast(Parent, Window).DialogResult = False
        End If
        WasCancelled = True
        RaiseCloseWindow()
    End Sub

    Protected Overridable Sub CloseChoice()
        If TypeOf (Parent) Is Window Then
            DirectCast(Parent, Window).DialogResult = True
        End If
        WasCancelled = False
        RaiseCloseWindow()
    End Sub

    Public Property WasCancelled As Boolean = True

    ''' <summary>
    ''' Derived dialogs can override this to point help elsewhere.
    ''' </summary>
    Public Overridable ReadOnly Property HelpPage As String
        Get
            Return "Navigating_Aurora.htm"
        End Get
    End Property
End Class
