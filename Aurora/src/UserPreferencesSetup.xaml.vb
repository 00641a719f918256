' A WPF page for editing the signed-in user's preferences, which live on the thread's
' ValvivioPrincipal and are shown through the "userPreferencesVM" view model and the
' "SearchCriteria" resource. Loading the page hooks navigation and prepares the view model. Any
' navigation away runs ConfirmExit, which can save, discard changes or cancel the navigation. Save
' and Refresh work on the principal's Preferences and then clear the view model's WasModified
' flag. A change flagged on either resource makes Refresh and ConfirmExit ask the user first.
Imports System.Windows.Navigation
Imports Valvivio.DAL
Imports Valvivio.ResourceTools


Partial Public Class UserPreferencesSetup
    Inherits System.Windows.Controls.Page

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub UserPreferences_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The handler removes itself once a navigation is allowed, so it does not keep firing for
        ' later navigations of the same NavigationService.
        AddHandler Me.NavigationService.Navigating, New NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)
        Dim viewModel As UserPreferencesVM = Me.FindResource("userPreferencesVM")

        If (viewModel IsNot Nothing) Then
            viewModel.CheckUser()
            viewModel.RefreshTemplateOptions()
        End If

        ' Preferred sites are hidden only when settings exist, CMAC features are on, and the user
        ' is in neither the Master nor the Administrator role. For example, an Administrator with
        ' CMAC on still sees them.
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso Not (Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) Then
            PreferredSites.Visibility = Visibility.Collapsed
        Else
            PreferredSites.Visibility = Visibility.Visible
        End If
        GeneralUserPreferencesExpander.Focus()
    End Sub

    'Saves the data in the current preferences instance
    Public Function Save() As Boolean
        Dim success As Boolean = False

        ' If the principal is not a ValvivioPrincipal, nothing is saved and the function returns
        ' False.
        If TypeOf (Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
            Dim criteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")

            If (criteria IsNot Nothing) Then
                ' This runs before SavePreferences, so whatever it applies to the preferences is
                ' included in the write.
                criteria.SetAsUserPreferences()
            End If

            Try
                CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.SavePreferences()
                success = True

                Dim viewModel As UserPreferencesVM = Me.FindResource("userPreferencesVM")
                ' The flag is cleared only after a successful save, so a save that throws still
                ' leaves ConfirmExit prompting.
                If viewModel IsNot Nothing Then viewModel.WasModified = False

            Catch ex As Exception
                ' handle any real errors
                ErrorManagement.LogError(ex.ToString())

                ' On failure the error is logged and the user is told, and success stays False, so
                ' ConfirmExit's Yes branch keeps the user on the page.
                Dim message As String = LocalizationExtension.GetResource("SaveError", Nothing)


                MessageBox.Show(message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return success
    End Function

    'Refreshes the information displayed on the page by popping a confirmation Yes/No messagebox (only if changes were made to fields on the page)
    Public Sub Refresh()
        Dim viewModel As UserPreferencesVM = Me.FindResource("userPreferencesVM")
        Dim criteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")

        ' If either resource cannot be found, Refresh does nothing.
        If viewModel IsNot Nothing AndAlso criteria IsNot Nothing Then

            If criteria.WasModified OrElse viewModel.WasModified = True Then  'If we know no changes were ever made, then don't even bother the user with an annoying question.
                If (MessageBox.Show(CStr(LocalizationExtension.GetResource("ConfirmRefreshUndo", Nothing)), Me.Title, MessageBoxButton.YesNo) = MessageBoxResult.Yes) Then
                    ' This reloads the preferences, then resets the criteria and preferred sites
                    ' and reruns CheckUser and RefreshTemplateOptions, which are the same
                    ' view-model steps the page runs on load.
                    CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()

                    viewModel.WasModified = False

                    criteria.SetToDefaultCriteria()
                    viewModel.ResetPreferredSites()  '#7414 Pgms-345: Refresh button should reset the preferred sites listing. 
                    viewModel.CheckUser()
                    viewModel.RefreshTemplateOptions()
                End If
            Else
                ' Nothing was changed, so the same reload runs without asking.
                CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.Refresh()

                viewModel.WasModified = False

                criteria.SetToDefaultCriteria()
                viewModel.ResetPreferredSites()  '#7414 Pgms-345: Refresh button should reset the preferred sites listing. 
                viewModel.CheckUser()
                viewModel.RefreshTemplateOptions()
            End If

        End If
    End Sub

    Public Function ConfirmExit() As Boolean
        Dim okToLeave As Boolean = True  'state value to return
        Dim viewModel As UserPreferencesVM = Me.FindResource("userPreferencesVM")
        Dim criteria As PersonSearchCriteria = Me.FindResource("SearchCriteria")


        ' If either resource is missing, leaving is allowed without a prompt.
        If viewModel IsNot Nothing AndAlso criteria IsNot Nothing Then

            If criteria.WasModified OrElse viewModel.WasModified = True Then
                Dim title As String = LocalizationExtension.GetResource("ConfirmExit", Nothing)
                Dim message As String = LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)
                Dim result As MessageBoxResult = MessageBox.Show(message, title, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)

                Select Case result
                    Case MessageBoxResult.Yes
                        ' The user can leave only if Save returns True.
                        okToLeave = Save()
                    Case MessageBoxResult.No
                        ' Choosing No discards the edits, resets the view state and lets the
                        ' navigation go ahead.
                        CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.RejectChanges()

                        viewModel.WasModified = False

                        criteria.SetToDefaultCriteria()
                        viewModel.ResetPreferredSites()  '#7414 Pgms-345: Resetting the preferred sites listing when cancelling.
                        viewModel.CheckUser()


                        okToLeave = True
                    ' Cancel, or closing the dialog, keeps the user on the page.
                    Case Else
                        okToLeave = False
                End Select
            End If
        End If


        Return okToLeave
    End Function


    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As NavigatingCancelEventArgs)
        ' AndAlso short-circuits here, so without a database connection ConfirmExit is never shown
        ' and every navigation is cancelled.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler Me.NavigationService.Navigating, New NavigatingCancelEventHandler(AddressOf NavigationService_Navigating)
        Else
            e.Cancel = True
        End If
    End Sub

End Class
