' Code-behind for a view whose constructor only loads its XAML-defined components.
Imports System.Windows.Controls.Primitives
Imports Valvivio.Enums
Imports System.Windows

Public Class ApplicationContactView
    Public Sub New()
        InitializeComponent()

    End Sub


End Class
