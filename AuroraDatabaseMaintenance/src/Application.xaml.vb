' On exit, disposes the current thread's principal when it is a ValvivioPrincipal; any exception
' reaching the WPF dispatcher unhandled is logged and marked handled, so the application keeps
' running instead of terminating.
Imports System.Threading
Imports Valvivio

Class Application

    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.Exit

        Dim ValvivioPrincipal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If ValvivioPrincipal IsNot Nothing Then
            ValvivioPrincipal.Dispose()
        End If

    End Sub

    Private Sub Application_DispatcherUnhandledException(sender As System.Object, e As System.Windows.Threading.DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        ErrorManagement.LogError(String.Format("{1}{0}{2}{0}", Environment.NewLine, e.Exception.ToString, e.Exception.StackTrace))
        e.Handled = True
    End Sub

End Class
