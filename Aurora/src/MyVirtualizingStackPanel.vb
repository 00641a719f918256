''' <summary>
''' The items panel of UserPage's tree view: a VirtualizingStackPanel that lets the page bring an
''' item that has no container yet into view by its index.
''' </summary>
Public Class MyVirtualizingStackPanel
    Inherits VirtualizingStackPanel

    Public Overloads Sub BringIntoView(ByVal index As Integer)
        BringIndexIntoView(index)
    End Sub

End Class
