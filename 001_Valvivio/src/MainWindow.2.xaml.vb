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

#End Region

#End Region

End Class
