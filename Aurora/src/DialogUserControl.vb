' Base for dialog content whose Cancel and Close commands both raise CloseWindow and differ only
' in the WasCancelled flag, so a host handling the event reads that flag to learn the outcome.
Imports System.Windows.Controls
Imports Valvivio.Commands

MustInherit Class DialogUserControl
    Inherits UserControl

    Public Event CloseWindow()
    Public Property Cancel As RelayCommand
    Public Property Close As RelayCommand

    Public Sub RaiseCloseWindow()
        RaiseEvent CloseWindow()
    End Sub

    Public Property WasCancelled As Boolean

    Public Overridable ReadOnly Property HelpPage As String
        Get
            Return "Navigating_Aurora.htm"
        End Get
    End Property

    Public Sub New()
        'Default to Cancel
        WasCancelled = True

        Cancel = New RelayCommand(AddressOf CancelChoice)
        Close = New RelayCommand(AddressOf CloseChoice)
    End Sub

    Private Sub CancelChoice()
        WasCancelled = True
        RaiseCloseWindow()
    End Sub

    ''' <summary>
    ''' An override that skips the base call must clear WasCancelled itself, or the dialog reports a
    ''' cancel.
    ''' </summary>
    Protected Overridable Sub CloseChoice()
        WasCancelled = False
        RaiseCloseWindow()
    End Sub
End Class
