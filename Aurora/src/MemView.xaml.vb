Imports System.Threading

''' <summary>
''' The memory viewer: asks a panel of the site for a block of its memory (Panel.ViewMemory) and
''' shows the rows the panel sends back for this operator (MemoryViewList).
''' </summary>
Public Class MemView
    Implements IAuroraSetupControl

    Private _memoryViewList As MemoryViewList
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Public Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        Panels.ItemsSource = site.Panels
        Panels.SelectedIndex = If(site.Panels.Count > 0, 0, -1)
        If _memoryViewList Is Nothing Then
            _memoryViewList = New MemoryViewList(DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal))
            Memory.ItemsSource = _memoryViewList
        End If
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return True
    End Function

    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Return True
    End Function

    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        If _memoryViewList IsNot Nothing Then _memoryViewList.Refresh()
    End Sub

    Private Sub ReadButton_Click(sender As Object, e As RoutedEventArgs)
        Dim panel As Panel = TryCast(Panels.SelectedItem, Panel)
        Dim bankNumber, memoryLocation As Integer
        If panel Is Nothing OrElse Not Integer.TryParse(Bank.Text, bankNumber) OrElse Not Integer.TryParse(Location.Text, memoryLocation) Then Return
        Try
            panel.ViewMemory(bankNumber, memoryLocation)
        Catch ex As Security.SecurityException
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToView"), ResourceTools.GetResource("MemoryViewer")), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs)
        If _memoryViewList IsNot Nothing Then _memoryViewList.RemoveAll()
    End Sub

End Class
