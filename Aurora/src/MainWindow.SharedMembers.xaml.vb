Imports System.Windows.Input

Partial Public Class MainWindow
    Inherits System.Windows.Window
    Implements System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

#Region " Railing Panel Setup "

#Region " Page Locals - Should these be moved from MainWindow? "

    ''' <summary>
    ''' Shared, so every MainWindow and any code that raises or binds this command share one object.
    ''' A RoutedCommand does no work on its own; it runs only where a CommandBinding for it is found
    ''' along the route from the target element.
    ''' </summary>
    Public Shared PanelStatusCommand As RoutedCommand = New RoutedCommand

    ''' <summary>
    ''' The signed-in operator's sites, the list the report pages' site pickers read
    ''' ({x:Static local:MainWindow.DataSource}); Nothing before sign-in.
    ''' </summary>
    Public Shared ReadOnly Property DataSource As IEnumerable(Of Site)
        Get
            Dim principal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            Return If(principal Is Nothing, Nothing, principal.Sites)
        End Get
    End Property

#End Region

#End Region

End Class
