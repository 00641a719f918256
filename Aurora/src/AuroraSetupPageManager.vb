Imports System.Windows.Controls.Primitives

''' <summary>
''' Handles the site selector of a setup page (its Owner): choosing another site first asks the
''' page whether it may be left, then opens the page for the new site; when the page refuses,
''' the selector goes back to the site it showed.
''' </summary>
Public Class AuroraSetupPageManager

    Private _previousSiteIndex As Integer = -1
    Private _reverting As Boolean

    Public Property Owner As IAuroraSetupControl

    ''' <summary>Forgets the site shown before, e.g. when the page shows a new, unlisted site.</summary>
    Public Sub ClearPreviousSiteIndex()
        _previousSiteIndex = -1
    End Sub

    Public Sub SitesListing_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Dim sitesListing As Selector = TryCast(sender, Selector)
        If sitesListing Is Nothing OrElse _reverting Then Return
        Dim newIndex As Integer = sitesListing.SelectedIndex
        If newIndex = _previousSiteIndex Then Return
        Dim newSite As Site = TryCast(sitesListing.SelectedItem, Site)
        If newSite Is Nothing Then Return
        If Owner IsNot Nothing AndAlso _previousSiteIndex >= 0 AndAlso Not Owner.ConfirmExit() Then
            _reverting = True
            Try
                sitesListing.SelectedIndex = _previousSiteIndex
            Finally
                _reverting = False
            End Try
            Return
        End If
        _previousSiteIndex = newIndex
        If Owner IsNot Nothing Then Owner.Initialize(newSite)
    End Sub

End Class
