' WPF page code-behind that lets the signed-in user pick the sites to work in and passes that
' choice to the shared UserWorkingSitesVM resource. Selections flow from the list through
' SignInToWorkingSites into SignIn. SignIn checks the count against the principal's enrolled
' sites, hands the sites to the view model and then runs a health check on the main window.
' CheckUserLoggedIn clears working sites for non-admins, lets the view model refresh, and then
' calls SetupPageControls to rebuild selection mode, filters and sort choices. The two sort
' dictionaries are refilled by both SetupPageControls and LanguageChanged, so their labels follow
' the current language.
Imports System.ComponentModel
Imports Valvivio.ResourceTools
Imports Valvivio.ResourceTools.LocalizationExtension
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.DAL
Imports System.Security

Partial Public Class ForcedWorkingSites
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Maps sort keys, as held in the view model's SortOn, to display labels for SortBy.
    ''' "CustomUniqueIdentifier" is added before "Name", and SetupPageControls selects by position,
    ''' using 1 for Name and 0 otherwise.
    ''' </summary>
    Private _sortByOptions As New Dictionary(Of String, String)()
    ''' <summary>
    ''' Maps "ASC" and "DESC" to labels for SortDirection, filled in that order, so index 0 is
    ''' ascending and index 1 is descending.
    ''' </summary>
    Private _sortDirectionOptions As New Dictionary(Of String, String)()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _mainWindowReference As MainWindow
    Public Property MainWindowReference() As MainWindow
        Get
            Return Me._mainWindowReference
        End Get
        Set(ByVal value As MainWindow)
            Me._mainWindowReference = value

            ' Forwards the window to the view model so SignIn can reach CheckSystemHealth through
            ' it. If the resource is not found, only this page keeps the reference.
            Dim coordinator As UserWorkingSitesVM = TryCast(Me.FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
            If coordinator IsNot Nothing Then
                coordinator.MainWindowReference = Me._mainWindowReference
            End If
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("MainWindowReference"))
        End Set
    End Property


    ''' <summary>
    ''' Yields the configured identifier name only when settings are loaded and the custom
    ''' identifier is enabled, and an empty string otherwise. The Loaded handler raises its change
    ''' so bindings read it again.
    ''' </summary>
    Public ReadOnly Property CustomSiteIdentifierText() As String
        Get
            Dim result As String = String.Empty
            If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                result = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            End If
            Return result
        End Get
    End Property
    Public Sub New()
        InitializeComponent()

        ' FindResource sees the XAML resources only after InitializeComponent has loaded them. The
        ' subscription lets this page re-raise a property derived from the view model.
        Dim usercoordinator As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        Dim hasUserCoordinator As Boolean = (usercoordinator IsNot Nothing)
        If hasUserCoordinator Then
            AddHandler usercoordinator.PropertyChanged, AddressOf WorkingSitesVMPropertyChanged
        End If
    End Sub

    Private Sub SaveEditWorkingSites_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        SignInToWorkingSites()
    End Sub

    Private Sub SignInToWorkingSites()
        ' Copies the selection into a new list, because SignIn takes a List(Of Site) and not the
        ' list box's collection. Interactive sign-in always asks for redirection to the main page.
        Dim selectedSites As New System.Collections.Generic.List(Of Site)

        For Each item As Site In SiteOptionsList.SelectedItems
            selectedSites.Add(item)
        Next
        Dim siteCount As Integer = selectedSites.Count
        If siteCount > 0 Then
            SignIn(selectedSites, True)
        Else
            MessageBox.Show(GetResource("MustWorkWitAtLeastOneSite", Nothing), GetResource("SelectSitesToWorkIn", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Private Sub SiteOptionsList_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles SiteOptionsList.MouseDoubleClick

        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim element As FrameworkElement = e.OriginalSource
        ' Proceeds only when the double click landed on an element whose DataContext is a Site, so
        ' clicks on empty space do nothing. It then signs in the whole current selection, not only
        ' the clicked item.
        Dim work As Site = TryCast(element.DataContext, Site)
        If work IsNot Nothing Then
            SignInToWorkingSites()
        End If
    End Sub

    Friend Sub SignIn(ByVal sites As List(Of Site), ByVal redirectToMainPage As Boolean)
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Needs a ValvivioPrincipal on the current thread and a non-empty list. Otherwise it falls
        ' through to the else branch.
        If principal IsNot Nothing AndAlso sites IsNot Nothing AndAlso sites.Count > 0 Then

            Dim workingsites As Integer = sites.Count
            Dim TotalSitesEnrolled As Integer = principal.EnrolledSites.Count
            ' Proceeds only with no more sites than the principal is enrolled in. With 5 enrolled,
            ' picking 4 or all 5 continues, while picking more shows the limit message.
            If workingsites <= TotalSitesEnrolled Then

                Dim sitesVM As UserWorkingSitesVM = CType(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
                ' Depends on the view model's MainWindowReference having been set, normally
                ' through this page's MainWindowReference setter, before the health check runs.
                sitesVM.SetWorkingSites(sites, redirectToMainPage)
                sitesVM.MainWindowReference.CheckSystemHealth()
            Else
                ' Joins the limit text and the at-least-one text with a space into a single
                ' message.
                MessageBox.Show($"{GetResource("MustWorkWithLimitedSites", Nothing)} {GetResource("MustWorkWitAtLeastOneSite", Nothing)}", GetResource("SelectSitesToWorkIn", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        Else
            ' An empty list with a known principal shows the prompt. Without a ValvivioPrincipal
            ' nothing is shown.
            If principal IsNot Nothing AndAlso sites.Count = 0 Then
                MessageBox.Show(GetResource("MustWorkWitAtLeastOneSite", Nothing), GetResource("SelectSitesToWorkIn", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            End If
        End If
    End Sub

    Friend Sub SignIn(ByVal site As Site, ByVal redirectToMainPage As Boolean)
        If site IsNot Nothing Then
            ' Wraps one site in a one-element list so the single-site path goes through the same
            ' enrolment-count check.
            SignIn(New List(Of Site)({site}), redirectToMainPage)
        Else
            MessageBox.Show(GetResource("MustWorkWitAtLeastOneSite", Nothing), GetResource("SelectSitesToWorkIn", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
        End If
    End Sub

    Public Sub CheckUserLoggedIn()

        Dim sitesVM As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)

        Dim workingUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        ' Only the "Master" and "Administrator" roles count as admin here.
        Dim workingSitesIsAdmin As Boolean = (workingUser.IsInRole("Master") OrElse workingUser.IsInRole("Administrator"))
        If workingUser IsNot Nothing AndAlso Not workingSitesIsAdmin Then
            ' Non-admins lose their current working sites and must choose again. Admins keep
            ' theirs, and SetupPageControls later preselects them.
            workingUser.Sites.Reset(New List(Of Site))
        End If
        If sitesVM IsNot Nothing Then
            sitesVM.CheckUserLoggedIn()
        End If

        ' Runs after the view model refresh, so the controls are set from the updated state.
        SetupPageControls()
    End Sub

    Private Sub WorkingSitesVMPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' Translates the view model's visibility change into this page's own image-source
        ' property, comparing the name without regard to case.
        If (String.Compare(e.PropertyName, "WorkingWithAllSitesVisibility", True) = 0) Then
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("WorkingWithAllSitesMenuImageSource"))
        End If

    End Sub
    Public Sub LanguageChanged()
        Dim languageResources As WorkingSitesResources = CType(FindResource("WorkingSitesResources"), WorkingSitesResources)
        If languageResources IsNot Nothing Then
            languageResources.LanguageChanged()
        End If

        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
            _sortByOptions("CustomUniqueIdentifier") = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            _sortByOptions("Name") = GetResource("Name", Nothing)
            ' ItemsSource is assigned again because a Dictionary raises no change notifications,
            ' and the combo box would otherwise keep the old labels. Sort-by labels are refilled
            ' only when the custom identifier is enabled.
            SortBy.ItemsSource = _sortByOptions
        End If

        _sortDirectionOptions("ASC") = GetResource("Ascending", Nothing)
        _sortDirectionOptions("DESC") = GetResource("Descending", Nothing)
        SortDirection.ItemsSource = _sortDirectionOptions
    End Sub

    Private Sub ForcedWorkingSites_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CustomSiteIdentifierText"))
    End Sub

    Private Sub SetupPageControls()
        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        Dim workingSitesIsAdmin As Boolean = (principal.IsInRole("Master") OrElse principal.IsInRole("Administrator"))
        ' Collapses both first and shows them only when enabled, so turning the setting off hides
        ' them on the next call.
        CustomSiteIDLabel.Visibility = Visibility.Collapsed
        CustomSiteIDFilterTextBox.Visibility = Visibility.Collapsed
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
            CustomSiteIDLabel.Visibility = Visibility.Visible
            CustomSiteIDFilterTextBox.Visibility = Visibility.Visible
        End If

        ' Admins may select several sites. Everyone else picks one, which SignIn then accepts as
        ' long as the principal is enrolled in at least one site.
        If principal IsNot Nothing AndAlso workingSitesIsAdmin Then
            SiteOptionsList.SelectionMode = SelectionMode.Extended
        Else
            SiteOptionsList.SelectionMode = SelectionMode.Single
        End If

        SiteOptionsList.InvalidateArrange()
        SiteOptionsList.InvalidateMeasure()
        ' Forces the ItemsSource binding to read its source again, so the list reflects any reset
        ' made in CheckUserLoggedIn.
        SiteOptionsList.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()

        Dim AddSiteButtonVisibilityConverter = New AddSiteVisibilityConverter
        ' Calls the converter directly to derive the button's visibility from the current
        ' principal, without a binding.
        AddSiteButton.Visibility = AddSiteButtonVisibilityConverter.Convert(True, GetType(Visibility), Threading.Thread.CurrentPrincipal, Nothing)

        If workingSitesIsAdmin Then
            ' Admin selection is rebuilt from scratch. When the principal works with all sites,
            ' the list stays empty rather than selecting every item.
            SiteOptionsList.SelectedItems.Clear()
        End If

        If workingSitesIsAdmin AndAlso principal IsNot Nothing Then
            If Not principal.Sites.IsWorkingWithAllSites Then

                For Each selectedSite As Site In principal.Sites

                    SiteOptionsList.SelectedItems.Add(selectedSite)
                Next
            End If
        End If
        Dim usercoordinator As UserWorkingSitesVM = TryCast(FindResource("UserWorkingSitesVM"), UserWorkingSitesVM)
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then

            _sortByOptions("CustomUniqueIdentifier") = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            _sortByOptions("Name") = GetResource("Name", Nothing)
            SortBy.ItemsSource = _sortByOptions
            ' A SortOn of "Name" selects index 1. Any other value selects the custom identifier at
            ' index 0.
            SortBy.SelectedIndex = If(usercoordinator.SortOn = "Name", 1, 0)
            SortBy.Visibility = Visibility.Visible
            SortByPrompt.Visibility = Visibility.Visible
        Else
            SortBy.Visibility = Visibility.Collapsed
            SortByPrompt.Visibility = Visibility.Collapsed
        End If


        _sortDirectionOptions("ASC") = GetResource("Ascending", Nothing)
        _sortDirectionOptions("DESC") = GetResource("Descending", Nothing)
        SortDirection.ItemsSource = _sortDirectionOptions
        ' Only "ASC" maps to index 0. Any other value, including an empty one, selects descending.
        SortDirection.SelectedIndex = If(usercoordinator.SortDirection = "ASC", 0, 1)

    End Sub

    Private Sub SiteOptionsList_Loaded(sender As Object, e As RoutedEventArgs)
        ' Items are preselected only for admins with specific working sites, because
        ' SetupPageControls adds them just in that case. The user is told about them when the list
        ' loads.
        If SiteOptionsList.SelectedItems.Count > 0 Then
            MessageBox.Show(GetResource("PreferredSitesPreSelected", Nothing), GetResource("SelectSitesToWorkIn", Nothing), MessageBoxButton.OK, MessageBoxImage.Asterisk)
        End If

    End Sub


    Private Sub AddSiteButton_Click(sender As Object, e As RoutedEventArgs)
        ' The database connection is checked before the role, so an offline user sees the
        ' connection message even without permission.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim SiteLabel As String = GetResource("Site", Nothing)
        Dim messsage As String = String.Format(GetResource("NoPermissionToAdd", Nothing), SiteLabel)
        Dim activePrincipal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        ' Only "Master" may add sites. "Administrator" is not enough here.
        If Not activePrincipal.IsInRole("Master") Then

            MessageBox.Show(messsage, SiteLabel, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim siteInformationPage As SiteInformation
        Try
            siteInformationPage = MainWindowReference.GetSiteInformationPage()

            ' Initialize runs only if navigation was accepted, and it receives a new site from the
            ' principal's EnrolledSites.Create.
            If siteInformationPage IsNot Nothing AndAlso Me.NavigationService.Navigate(siteInformationPage) Then
                siteInformationPage.Initialize(activePrincipal.EnrolledSites.Create)
            End If
        Catch securityEx As SecurityException
            MessageBox.Show(messsage, SiteLabel, MessageBoxButton.OK, MessageBoxImage.Error)

            Return
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End Try
    End Sub

    Private Sub ClearSelection_Click(sender As Object, e As RoutedEventArgs)
        ClearCurrentSelection()
    End Sub
    Friend Sub ClearCurrentSelection()
        ' A ListBox allows SelectedItems to be changed only in a multiple selection mode, so
        ' Single mode clears through SelectedItem instead.
        If SiteOptionsList.SelectionMode = SelectionMode.Single Then

            SiteOptionsList.SelectedItem = Nothing

        Else
            SiteOptionsList.SelectedItems.Clear()
        End If
    End Sub
End Class
