' Menu subclass that adds no members, so it behaves as the WPF Menu.
Imports System.Windows
Imports System.Windows.Automation.Peers

Public Class BubbleBarMenu
    Inherits System.Windows.Controls.Menu

End Class
