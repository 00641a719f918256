' Hosts a room search control; when it reports a newly created guest, that guest becomes the
' DataContext of the constructor-supplied page, which is then navigated to.
Imports System.Windows.Controls

Partial Public Class RoomAvailablilitySearch
    Inherits Page

    Private ReadOnly _personPage As Page

    Public Sub New(ByVal editPage As Page)

        InitializeComponent()
        _personPage = editPage
        AddHandler RoomSearchCtrl.GuestCreated, AddressOf GuestCreated

    End Sub

    Private Sub GuestCreated(ByVal sender As Object, ByVal e As GuestCardEventArgs)

        ' If there is no target page, no guest, or no NavigationService, nothing happens.
        If Not _personPage Is Nothing AndAlso Not e.Guest Is Nothing AndAlso Not Me.NavigationService Is Nothing Then
            _personPage.DataContext = e.Guest
            Me.NavigationService.Navigate(_personPage)
        End If

    End Sub

    Public Sub Refresh()
        RoomSearchCtrl.Refresh()
    End Sub
End Class
