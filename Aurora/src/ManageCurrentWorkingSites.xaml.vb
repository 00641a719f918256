Imports System.ComponentModel

''' <summary>
''' The working-sites part of the main menu: shows the sites the operator works with and lets them
''' pick others. It works through the shared UserWorkingSitesVM (an application resource), as the
''' forced working-sites page does.
''' </summary>
Partial Public Class ManageCurrentWorkingSites

    Private ReadOnly Property SitesVM As UserWorkingSitesVM
        Get
            Return TryCast(TryFindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        End Get
    End Property

    Public Property MainWindowReference As MainWindow
        Get
            If SitesVM Is Nothing Then Return Nothing
            Return SitesVM.MainWindowReference
        End Get
        Set(value As MainWindow)
            If SitesVM IsNot Nothing Then SitesVM.MainWindowReference = value
        End Set
    End Property

    Public Sub CheckUserLoggedIn()
        If SitesVM IsNot Nothing Then SitesVM.CheckUserLoggedIn()
    End Sub

    Public Sub CheckWorkingSites()
        If SitesVM IsNot Nothing Then SitesVM.CheckWorkingSites()
    End Sub

    ''' <summary>Rebuilds the lists from the operator's current working sites.</summary>
    Public Sub ResetWorkingOptions()
        If SitesVM IsNot Nothing AndAlso SitesVM.UserLoggedIn Then SitesVM.ResetWorkingOptions(True)
    End Sub

    ''' <summary>Applies the filter and sort again to both lists.</summary>
    Public Sub RefreshView()
        If SitesVM Is Nothing Then Return
        CollectionViewSource.GetDefaultView(SitesVM.WorkingSiteOptions).Refresh()
        CollectionViewSource.GetDefaultView(SitesVM.WorkingSitesSelected).Refresh()
    End Sub

    ''' <summary>Reads the captions again in the new language.</summary>
    Public Sub LanguageChanged()
        Dim vm As Object = DataContext
        DataContext = Nothing
        DataContext = vm
    End Sub

    Private Sub SiteFilter_TextChanged(sender As Object, e As TextChangedEventArgs) Handles SiteFilter.TextChanged
        RefreshView()
    End Sub

    Private Sub SiteCheckBox_Loaded(sender As Object, e As RoutedEventArgs)
        Dim box As CheckBox = DirectCast(sender, CheckBox)
        box.IsChecked = SitesVM IsNot Nothing AndAlso SitesVM.TempWorkingSitesSelected.Contains(TryCast(box.DataContext, Site))
    End Sub

    Private Sub SiteCheckBox_Click(sender As Object, e As RoutedEventArgs)
        Dim box As CheckBox = DirectCast(sender, CheckBox)
        Dim clickedSite As Site = TryCast(box.DataContext, Site)
        If SitesVM Is Nothing OrElse clickedSite Is Nothing Then Return
        If box.IsChecked Then
            SitesVM.SelectSite(clickedSite)
        Else
            SitesVM.UnselectSite(clickedSite)
        End If
    End Sub

    Private Sub SelectAll_Click(sender As Object, e As RoutedEventArgs)
        If SitesVM IsNot Nothing Then SitesVM.SelectAll()
    End Sub

    Private Sub SelectNone_Click(sender As Object, e As RoutedEventArgs)
        If SitesVM IsNot Nothing Then SitesVM.UnselectAll()
    End Sub

End Class
