Imports System.Threading

''' <summary>
''' Chooses the site a site-scoped setup page (its SetupControl) opens for: the page is shown at
''' once when the operator works on one site, else after a site is picked from the working sites.
''' InactivePanelsOnly, set before Initialize, lists only the sites holding an inactive panel.
''' </summary>
Public Class SiteSearchPage

    Private _setupControl As IAuroraSetupControl
    Private _frame As Frame

    Public Property InactivePanelsOnly As Boolean

    Public ReadOnly Property SetupControl As IAuroraSetupControl
        Get
            Return _setupControl
        End Get
    End Property

    Public Sub Initialize(ByVal setupControl As IAuroraSetupControl, ByVal contentFrame As Frame)
        _setupControl = setupControl
        _frame = contentFrame
        Dim sites As List(Of Site) = FindSites()
        If sites.Count = 1 Then
            OpenSite(sites(0))
        Else
            SearchText.Text = String.Empty
            SitesFound.ItemsSource = sites
            _frame.Navigate(Me)
        End If
    End Sub

    Public Sub Refresh()
        SitesFound.ItemsSource = FindSites()
    End Sub

    Private Function FindSites() As List(Of Site)
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal Is Nothing Then Return New List(Of Site)
        Dim text As String = SearchText.Text
        Return principal.Sites.Where(Function(s) (String.IsNullOrEmpty(text) OrElse s.Name.IndexOf(text, StringComparison.CurrentCultureIgnoreCase) >= 0) AndAlso
                                         (Not InactivePanelsOnly OrElse s.Panels.Any(Function(p) Object.Equals(p.Status, Enums.PanelStatus.Inactive)))).
                               OrderBy(Function(s) s.Name).ToList()
    End Function

    Private Sub OpenSite(ByVal site As Site)
        InactivePanelsOnly = False
        _setupControl.Initialize(site)
        _frame.Navigate(_setupControl)
    End Sub

    Private Sub SearchText_TextChanged(sender As Object, e As TextChangedEventArgs)
        If _setupControl IsNot Nothing Then Refresh()
    End Sub

    Private Sub OpenButton_Click(sender As Object, e As RoutedEventArgs)
        Dim site As Site = TryCast(SitesFound.SelectedItem, Site)
        If site IsNot Nothing Then OpenSite(site)
    End Sub

    Private Sub SitesFound_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs)
        OpenButton_Click(sender, e)
    End Sub

End Class
