' Code-behind for a setup page that shows and edits one Site, held in a SiteViewModel set as the
' page's DataContext. Initialize sets that view model, which raises DataContextChanged and
' rebuilds the user grids. Loaded then refreshes permission bindings, applies application settings
' and hooks a Navigating guard. That guard calls ConfirmExit, which may call Save. The page
' listens to the principal's shared site collection so it can leave when the shown site is removed
' and deleted. Photo changes and saves are gated by roles, and the Best region exports or imports
' a site file behind a password dialog.
Imports System.Collections.ObjectModel
Imports Valvivio.DAL.DbExtensions
Imports Telerik.Windows.Controls

Partial Public Class SiteInformation
    Inherits Page
    Implements IAuroraSetupControl

#Region "Members"

    ''' <summary>
    ''' One manager per page, owned by this page. Selection changes for existing sites are forwarded
    ''' to it, and Initialize clears its previous index when a new site is shown.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}
    ''' <summary>
    ''' Filled lazily by GetLoginInfo: its Source is set on first use only, and the same dictionary
    ''' then serves every later password dialog.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary

#End Region

#Region "Public Members"
    Public ReadOnly Property [PageManager] As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property
#End Region

    ''' <summary>
    ''' The cast chain requires the thread principal to be a ValvivioPrincipal whose Sites is an
    ''' MTObservableCollection(Of Site); otherwise CType throws and the page cannot be built.
    ''' </summary>
    Public Sub New()
        InitializeComponent()

        AddHandler CType(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf SitesCollectionChanged
    End Sub

    ''' <summary>
    ''' Any new view model, including the one Initialize assigns and the Nothing that
    ''' CheckSiteDeleted assigns, rebuilds the user grids for the current roles.
    ''' </summary>
    Private Sub SiteInformation_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        initializeSelectedUsers()

    End Sub

    Private Sub SiteInformation_Unloaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Unloaded

        ' Stop listening to the shared site collection while the page is not shown.
        RemoveHandler CType(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf SitesCollectionChanged

    End Sub

    ''' <summary>
    ''' Order matters here: re-attach the collection listener, leave at once if the site was
    ''' deleted, then set up focus, bindings and settings-driven visibility, and only last attach
    ''' the navigation guard.
    ''' </summary>
    Private Sub SiteInformation_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ' Listen to the shared site collection again, attached once only.
        RemoveHandler CType(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf SitesCollectionChanged
        ' The constructor already attached this handler, so removing it first keeps exactly one
        ' subscription. Otherwise the first load would register it twice and
        ' SitesCollectionChanged would run twice per removal. Removing a delegate that is not
        ' attached does nothing.
        AddHandler CType(CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites, HelperClasses.MTObservableCollection(Of Site)).CollectionChanged, AddressOf SitesCollectionChanged

        ' Check if the Site has been deleted
        If CheckSiteDeleted() Then
            ' CheckSiteDeleted has already navigated back, so the rest of the setup, including the
            ' navigation guard, is skipped for this page.
            Return
        End If

        'Give focus to the Site Name
        SiteName.Focus()

        'Force a data-binding update
        UpdatePermissionBindings()

        'Hide Site notes
        SiteNotesLabel.Visibility = Visibility.Collapsed
        ' Notes stay hidden by default and are shown further down only when both the CMAC features
        ' flag and the site notes flag are set. If AppSettings is Nothing they stay hidden.
        SiteNotes.Visibility = Visibility.Collapsed

        'If the checkbox is checked, disable it
        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        ' Once a site is stored with ExtendedMemory set, the box is locked. The same rule is
        ' applied again after a selection change and after a successful save.
        If currentViewModel.Site IsNot Nothing AndAlso currentViewModel.Site.ExtendedMemory Then
            ExtendedMemoryCheckbox.IsEnabled = False
        Else
            ExtendedMemoryCheckbox.IsEnabled = True
        End If

        If ApplicationSettings.AppSettings IsNot Nothing Then

            'Hide the Site selection if necessary
            'US2694 Add to control only if Working With All
            'US2695 Add to control only if Working With All
            Dim kp = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            ' Collapses only when all four conditions hold: CMAC features on, forced working sites
            ' on, a ValvivioPrincipal, and that principal working with all sites. If any one is
            ' false, the selector is shown.
            If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso
                ApplicationSettings.AppSettings.ForcedWorkingSites AndAlso kp IsNot Nothing AndAlso kp.Sites.IsWorkingWithAllSites Then

                SiteSelectionSection.Visibility = Visibility.Collapsed
                'US3189
            Else
                SiteSelectionSection.Visibility = Visibility.Visible
            End If

            'Set the visibility of the Site ID fields
            CustomSiteIDLabel.Content = ApplicationSettings.AppSettings.CustomSiteIdentifier.Name
            ' The label text comes from the configured identifier's Name. The label and the value
            ' box share one IsEnabled flag, so they are always shown or hidden together.
            CustomSiteIDLabel.Visibility = If(ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled, Windows.Visibility.Visible, Windows.Visibility.Collapsed)
            CustomSiteIdentifierValue.Visibility = If(ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled, Windows.Visibility.Visible, Windows.Visibility.Collapsed)

            'Set focus to the custom Site ID textbox if it's enabled
            If ApplicationSettings.AppSettings.CustomSiteIdentifier.IsEnabled Then
                ' SiteName was focused earlier, so when the custom identifier is enabled this
                ' later call takes focus away from it.
                CustomSiteIdentifierValue.Focus()
            End If

            'Show Site notes as necessary
            If ApplicationSettings.AppSettings.CMACFeaturesEnabled AndAlso ApplicationSettings.AppSettings.SiteNotesEnabled Then
                'Show the Labels
                SiteNotesLabel.Visibility = Visibility.Visible

                'Show the data entry
                SiteNotes.Visibility = Visibility.Visible

            End If

            ' Runs only when settings are loaded, so Best controls keep their previous visibility
            ' when AppSettings is Nothing.
            CheckBestVisibility()

        End If


        ' Attach the navigation event handler.
        AddHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating

    End Sub

    ''' <summary>
    ''' Called from Loaded and at the end of Save on every path that reaches its end. Each named
    ''' element must carry a binding on the given property, because UpdateTarget is called on the
    ''' returned expression without a null check.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'These bindings change based on permissions and the current data context, but don't update
        'automatically when the permission or data context changes. We need to issue manual update
        'calls in order to refresh the read-only state of controls and visibility of messages.

        'Prevent editing the page unless edit permissions have been granted
        'Also prevent selecting master in the site edit page if not master
        Me.RightSide.GetBindingExpression(Grid.IsEnabledProperty).UpdateTarget()

        'Prevent editing photo unless edit permissions have been granted
        Me.PhotoControls.GetBindingExpression(Grid.VisibilityProperty).UpdateTarget()

        'Show the Site info only if a Site is selected.
        'Show the Site info only if permissions granted.
        Me.SiteInfoSection.GetBindingExpression(Grid.VisibilityProperty).UpdateTarget()

        'Show the Site info only if a Site is selected.
        'Show the Site info only if permissions granted.
        Me.SiteInfoDockPanel.GetBindingExpression(Grid.VisibilityProperty).UpdateTarget()

        'Show the No Permission message if necessary
        Me.NoPermissionMessage.GetBindingExpression(TextBlock.VisibilityProperty).UpdateTarget()

    End Sub

    Private Sub SitesListing_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        ' A cleared selection, such as the SelectedIndex of -1 set by Initialize for a new site,
        ' ends here without touching the Best box or the user grids.
        If (CType(sender, ComboBox)).SelectedItem Is Nothing Then Return

        ' Only saved sites are handed to the page manager; a new site in the list skips that step.
        ' Both cases still recompute Best visibility and rebuild the user grids.
        If Not CType((CType(sender, ComboBox)).SelectedItem, Site).IsNew Then
            _pageManager.SitesListing_SelectionChanged(sender, e)
            'If the checkbox is checked, disable it
            Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            If currentViewModel.Site.ExtendedMemory Then
                ExtendedMemoryCheckbox.IsEnabled = False
            Else
                ExtendedMemoryCheckbox.IsEnabled = True
            End If
        End If
        CheckBestVisibility()
        initializeSelectedUsers()

    End Sub

    ''' <summary>
    ''' Steps: check the database connection, then the edit rule, then open the image editor as a
    ''' modal dialog bound to the button's own DataContext.
    ''' </summary>
    Private Sub AddPhotoButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles AddPhotoButton.Click

        ' US2692: Check to see if the database is still connected
        If (Not DatabaseState.CanConnect) Then

            MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)

        Else

            Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            Dim canEditTargetObject As Site = Nothing
            ' With no view model, or a view model without a site, the target stays Nothing and the
            ' permission error below is shown.
            If currentViewModel IsNot Nothing Then canEditTargetObject = currentViewModel.Site

            'Enforce security
            If canEditTargetObject Is Nothing OrElse Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
                (Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") AndAlso canEditTargetObject.IsNew)) Then

                ' Editing is allowed when the principal is a ValvivioPrincipal and holds
                ' Edit-SiteInformation, or holds Master and the site is still new. For example, a
                ' Master without Edit-SiteInformation can add a photo to an unsaved site but not
                ' to a stored one.
                Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
                MessageBox.Show(errorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)

            Else

                Dim imageEditor As New ImageEditorUI
                ' The editor gets the button's inherited DataContext rather than the page's view
                ' model itself, and opens with IsEditing False.
                imageEditor.DataContext = (CType(sender, FrameworkElement)).DataContext
                imageEditor.IsEditing = False
                Dim imageEditorDialog As New ValvivioDialogWindow
                imageEditorDialog.Content = imageEditor
                imageEditorDialog.ResizeMode = System.Windows.ResizeMode.NoResize
                imageEditorDialog.Title = CType(ResourceTools.LocalizationExtension.GetResource("ImageEditor", Nothing), String)
                imageEditorDialog.WindowStartupLocation = WindowStartupLocation.CenterScreen
                imageEditorDialog.ShowDialog()

            End If

        End If

    End Sub

    ''' <summary>
    ''' Uses the same connection check and the same role rule as AddPhotoButton_Click before asking
    ''' to remove the photo.
    ''' </summary>
    Private Sub DeletePhotoButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles DeletePhotoButton.Click

        ' US2692: Check to see if the database is still connected
        If (Not DatabaseState.CanConnect) Then

            MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)

        Else

            Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
            Dim canEditTargetObject As Site = Nothing
            If currentViewModel IsNot Nothing Then canEditTargetObject = currentViewModel.Site

            'Enforce security
            If canEditTargetObject Is Nothing OrElse Not TypeOf System.Threading.Thread.CurrentPrincipal Is ValvivioPrincipal OrElse
                (Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") AndAlso canEditTargetObject.IsNew)) Then

                Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
                MessageBox.Show(errorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)

            Else

                Try
                    ' A site with no photo returns quietly, with no confirmation box.
                    If (CType(Me.DataContext, SiteViewModel)).Site.Photo Is Nothing Then
                        Return
                    End If

                    Dim boxResult As MessageBoxResult = MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("ConfirmSiteImageDeletion", Nothing), String), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                    If boxResult = MessageBoxResult.Yes Then
                        ' Clearing the property is the whole deletion here. Exceptions it raises
                        ' are turned into the messages in the Catch blocks below.
                        CType(Me.DataContext, SiteViewModel).Site.Photo = Nothing
                    End If
                Catch ex As System.Security.SecurityException
                    Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
                    MessageBox.Show(errorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioDatabaseConnectionLostException

                    MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)

                Catch ex As Exception
                    Dim message As String = CType(ResourceTools.LocalizationExtension.GetResource("DeleteError", Nothing), String)

                    ' Log text is "Delete Error", a newline, the exception's ToString, another
                    ' newline and then its stack trace.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))

                    MessageBox.Show(message, Title, MessageBoxButton.OK, MessageBoxImage.Error)

                End Try

            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when targetObject.Save completes, or when a merge retry succeeds. Each
    ''' early exit and each caught failure returns False. The site must be bound, the database
    ''' reachable, and the same Edit-SiteInformation or Master-on-new-site rule met.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save

        ' With nothing bound it returns False without showing any message, so callers such as
        ' ConfirmExit treat it as a failed save.
        If Me.DataContext Is Nothing Then Return False

        ' US2692: Check to see if the database is still connected
        If (Not DatabaseState.CanConnect) Then
            MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currentViewModel Is Nothing Then Return False

        Dim targetObject As Site = currentViewModel.Site
        If targetObject Is Nothing Then Return False

        'Enforce security
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso Not (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") AndAlso targetObject.IsNew) Then

            Dim errorMessage As String = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
            MessageBox.Show(errorMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False

        End If

        Dim saveSuccessful As Boolean = False
        Dim validationErrors As New List(Of String)
        Dim invalidPropertyErrors As New List(Of ValvivioValidationError)

        ' Or, not OrElse, so both checks always run. Both error lists are filled even when the
        ' page-level check already failed, and RevalidateBindings can then mark every invalid
        ' property.
        If Not ValidationHelper.IsValid(Me, validationErrors) Or Not targetObject.Validate(invalidPropertyErrors) Then
            ValidationHelper.RevalidateBindings(Me, invalidPropertyErrors)

            For Each error_ In invalidPropertyErrors
                'Tell the user about invalid data
                Dim message As String = ""

                ' Name is read through late binding, and only after reflection confirms the
                ' instance has a Name property. For example, Name "Address" with error "is
                ' required" gives "Address: is required". A blank or missing Name falls back to
                ' the instance's type name.
                If error_.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CStr(error_.Instance.Name)) Then

                    ' The comparison ignores case. An instance named CustomUniqueIdentifier is
                    ' shown under the display name configured for the custom site identifier
                    ' instead.
                    If String.Compare(CStr(error_.Instance.Name), "CustomUniqueIdentifier", True) <> 0 Then
                        message = String.Format("{0}: {1}", error_.Instance.Name, error_.ErrorMessage)
                    Else
                        message = (String.Format("{0}: {1}", CType(ApplicationSettings.AppSettings.CustomSiteIdentifier, CustomUniqueIdentifier).Name, error_.ErrorMessage))
                    End If

                Else

                    message = String.Format("{0}: {1}", error_.Instance.GetType().Name, error_.ErrorMessage)

                End If


                ' Page-level and property-level checks can report the same text, so each line is
                ' added once.
                If Not validationErrors.Contains(message) Then validationErrors.Add(message)
            Next

            Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()

            For Each s In validationErrors
                sb.AppendLine(s)
            Next

            ' All distinct problems appear together in one box, one per line, and saveSuccessful
            ' stays False.
            MessageBox.Show(sb.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Error)

        Else
            Try
                ' Read before Save so the working-site update below depends on whether the site
                ' was new when the save began.
                Dim wasNew = targetObject.IsNew
                targetObject.Save()
                saveSuccessful = True

                ' Requires the application's main window to be a MainWindow; the CType throws
                ' otherwise.
                Dim appMainWindow As MainWindow = CType(Application.Current.MainWindow, MainWindow)
                ' If new site, add this site to the latest working sites and update working sites
                If wasNew Then
                    ' A newly created site is made a working site first, and then the working-site
                    ' list is updated.
                    appMainWindow.SetNewSiteAsWorkingSite(targetObject)
                    appMainWindow.UpdateWorkingSites()
                End If
                'If the checkbox is checked, disable it
                If targetObject.ExtendedMemory Then
                    ExtendedMemoryCheckbox.IsEnabled = False
                Else
                    ExtendedMemoryCheckbox.IsEnabled = True
                End If
                initializeSelectedUsers()

            Catch ex As System.Security.SecurityException
                Dim errorMessage = String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title)
                MessageBox.Show(CStr(errorMessage), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioValidationException
                ValidationHelper.RevalidateBindings(Me, ex.InvalidPropertyErrors)
                MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                ' No discards local edits through Refresh(False). Yes merges through Refresh(True)
                ' and then calls Save again, and that call's result becomes this call's result. A
                ' further conflict in the retry prompts again. In both branches SiteUsers is
                ' cleared before the grids are rebuilt, so the users come from the refreshed site.
                Dim confirmResult = MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing), String), MessageBoxButton.YesNo, MessageBoxImage.Warning)

                If confirmResult = MessageBoxResult.No Then
                    'DISCARD changes
                    targetObject.Refresh(False)
                    Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing Then
                        viewModel.SiteUsers.Clear()
                    End If
                    initializeSelectedUsers()
                Else
                    'MERGE changes
                    targetObject.Refresh(True)
                    Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                    If viewModel IsNot Nothing Then
                        viewModel.SiteUsers.Clear()
                    End If
                    initializeSelectedUsers()
                    saveSuccessful = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException

                MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        End If

        ' Skipped by the early returns above, but run after both validation failure and every save
        ' outcome, so read-only state matches the roles and the current site.
        UpdatePermissionBindings()

        Return saveSuccessful
    End Function

    ''' <summary>
    ''' The enrolled list is refreshed first so the Contains check sees the current enrolment. Only
    ''' a site that is still enrolled reloads its own data; in every case the user grids are
    ''' rebuilt.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh

        'Refresh the list of assigned sites
        Dim currentUser As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If currentUser IsNot Nothing Then currentUser.EnrolledSites.Refresh(True)

        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
            If CType(currentUser.EnrolledSites, Collection(Of Site)).Contains(currentViewModel.Site) Then
                currentViewModel.Site.Refresh(True)

            End If

        End If
        initializeSelectedUsers()
    End Sub

    ''' <summary>
    ''' Returns True when nothing is bound, no site is set, or the site is unmodified and valid.
    ''' Otherwise the user chooses: Yes returns Save's result, No rejects the changes and returns
    ''' True, and Cancel or closing the box returns False so the caller stays.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit

        Dim result As Boolean = True

        If Me.DataContext Is Nothing Then Return result

        Dim site As Site = TryCast(Me.DataContext, SiteViewModel).Site
        If site Is Nothing Then Return result

        Dim validationErrors As New List(Of String)
        ' Validity is checked over WindowContent, so invalid but unmodified input also triggers
        ' the prompt.
        If site.WasModified OrElse Not ValidationHelper.IsValid(Me.WindowContent, validationErrors) Then
            Dim message = String.Format(CType(ResourceTools.LocalizationExtension.GetResource("SaveChangesToQuestion", Nothing), String), site.Name)
            Dim boxResult As MessageBoxResult = MessageBox.Show(message, CType(ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing), String), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            Select Case boxResult
                Case MessageBoxResult.Yes
                    'Save
                    Using New WaitCursor
                        result = Save()
                    End Using

                Case MessageBoxResult.No
                    'Discard
                    Using New WaitCursor
                        Dim p As ValvivioPrincipal = CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                        site.RejectChanges()
                        ' A site missing from the principal's Sites, such as a never-saved new
                        ' one, is dropped from the view model after its changes are rejected.
                        If Not CType(p.Sites, Collection(Of Site)).Contains(site) Then
                            TryCast(Me.DataContext, SiteViewModel).SetSite(Nothing)
                        End If
                        Dim viewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
                        If viewModel IsNot Nothing Then
                            viewModel.SiteUsers.Clear()
                        End If
                    End Using

                Case Else
                    'Don't leave this area
                    result = False
            End Select

        End If

        Return result
    End Function

    ''' <summary>
    ''' Reacts only to Remove actions whose removed items include the shown site. Add, Reset and
    ''' Replace notifications are ignored. The CType assumes the DataContext is a SiteViewModel
    ''' whenever one is set.
    ''' </summary>
    Private Sub SitesCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If Me.DataContext IsNot Nothing AndAlso e.Action = Collections.Specialized.NotifyCollectionChangedAction.Remove AndAlso e.OldItems.Contains(CType(Me.DataContext, SiteViewModel).Site) Then
            CheckSiteDeleted()
        End If
    End Sub

    ''' <summary>
    ''' Alternate method for initializing this control.
    ''' </summary>
    ''' <param name="site">The Site instance that will be viewed/modified by this control</param>
    Friend Sub Initialize(site As Site)
        ' Setting the DataContext raises DataContextChanged before the list selection changes, so
        ' the user grids are built once here and again by the selection handler.
        Me.DataContext = New SiteViewModel(site)

        If Not site.IsNew Then
            'This will fire the site list change, which in turn initializes the ViewModel
            Me.SitesListing.SelectedItem = site
        Else
            Me.SitesListing.SelectedIndex = -1
            'So the setup manager can obey the discard changes prompt when selecting this site
            Me._pageManager.ClearPreviousSiteIndex()
        End If
    End Sub

    ''' <summary>
    ''' The interface entry point delegates to the Friend method, so both kinds of caller follow one
    ''' path.
    ''' </summary>
    Private Sub IAuroraSetupControl_Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.Initialize(site)
    End Sub

    ''' <summary>
    ''' Navigation is allowed only when the database is reachable and ConfirmExit returns True. With
    ''' the connection lost, AndAlso skips the prompt and navigation is always cancelled. Once
    ''' allowed, the handler is detached, so the next Loaded can attach a single new one.
    ''' </summary>
    Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)

        If DatabaseState.CanConnect AndAlso ConfirmExit() Then

            ' Detach the navigation event handler if we are going to allow navigation.
            RemoveHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating

        Else

            ' Cancel navigation if the site has unsaved changes and the user selects 'Cancel'.
            e.Cancel = True

        End If

    End Sub

    ''' <summary>
    ''' Only the transition to checked is confirmed; unchecking passes without a prompt. Answering
    ''' No puts the box back to unchecked, so the bound value does not stay set.
    ''' </summary>
    Private Sub ExtendedMemoryCheckbox_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        'Extended Memory is irreversible so prompt the user before checking

        If CType(sender, CheckBox).IsChecked.GetValueOrDefault Then

            Dim messageText As String = CType(ResourceTools.LocalizationExtension.GetResource("ExtendedMemoryQuestion", Nothing), String)
            Dim messageTitle As String = CType(ResourceTools.LocalizationExtension.GetResource("ExtendedMemoryTitle", Nothing), String)

            If MessageBox.Show(messageText, messageTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                CType(sender, CheckBox).IsChecked = True
            Else
                CType(sender, CheckBox).IsChecked = False
            End If

        End If

    End Sub

    ''' <summary>
    ''' Used for the default credential type list. Only EPlex is hidden here, so PINOnly
    ''' remains selectable; the other filter hides both. SymelorIntegratedCredential17Byte is
    ''' offered only in Symelor integrated mode.
    ''' </summary>
    Private Sub DefaultCredentialTypeViewSource_Filter(sender As System.Object, e As System.Windows.Data.FilterEventArgs)
        'UI does not allow selecting certain credential types that are not implemented.

        Select Case CType(TryCast(e.Item, System.Enum), Enums.CredentialType)
            ' This credential type is listed only while SymelorIntegratedMode is on, and hidden
            ' otherwise.
            Case Enums.CredentialType.SymelorIntegratedCredential17Byte
                e.Accepted = ApplicationSettings.AppSettings.SymelorIntegratedMode

            Case Enums.CredentialType.EPlex
                'Do not show e-Plex credential options here, they use a different widget to enter its credential number
                e.Accepted = False

            Case Else
                e.Accepted = True

        End Select
    End Sub

    ''' <summary>
    ''' Same rules as the default filter, except that PINOnly is also hidden.
    ''' </summary>
    Private Sub CredentialTypeViewSource_Filter(sender As System.Object, e As System.Windows.Data.FilterEventArgs)
        'UI does not allow selecting certain credential types that are not implemented.

        Select Case CType(TryCast(e.Item, System.Enum), Enums.CredentialType)
            ' Same rule as the default filter: shown only in integrated mode.
            Case Enums.CredentialType.SymelorIntegratedCredential17Byte
                e.Accepted = ApplicationSettings.AppSettings.SymelorIntegratedMode

            Case Enums.CredentialType.EPlex,
                 Enums.CredentialType.PINOnly
                'Do not show e-Plex credential options here, they use a different widget to enter its credential number
                e.Accepted = False

            Case Else
                e.Accepted = True

        End Select
    End Sub

    ''' <summary>
    ''' Joins batch and card as batch-card when a batch is given. For example, batch "12" and card
    ''' "3456" give "12-3456", while a blank batch gives "3456" alone. The chosen credential type
    ''' comes from SelectedCredential, and the site returns a list of exceptions.
    ''' </summary>
    Private Sub SetEPlexMasterCredential_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
            Dim formattedInput As String = String.Empty

            If Not String.IsNullOrWhiteSpace(Me.BatchNumberTxt.Text) Then
                formattedInput = String.Format("{0}-{1}", Me.BatchNumberTxt.Text, Me.CardNumberTxt.Text)
            Else
                formattedInput = Me.CardNumberTxt.Text
            End If

            Dim lstExceptions = currentViewModel.Site.SetEPlexMasterCredentialNumber(formattedInput,
                                                                                     CType(Me.SelectedCredential.SelectedItem, Enums.CredentialType))

            If lstExceptions.Count > 0 Then
                ' Only the first exception is shown. It is placed as a validation error on
                ' TestGrid's BindingGroup binding, and ClearEPlexMasterCredentialPopUp removes
                ' that mark.
                Dim validationError As ValidationError = New ValidationError(New ExceptionValidationRule(), TestGrid.GetBindingExpression(Grid.BindingGroupProperty))
                validationError.ErrorContent = lstExceptions(0).Message
                Validation.MarkInvalid(TestGrid.GetBindingExpression(Grid.BindingGroupProperty), validationError)
            Else
                'no exception - successfull Save of the master credential
                Me.MasterCredentialBtn.IsChecked = False
            End If

        End If
    End Sub

    Private Sub RemoveEPlexMasterCredential_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
            ' Nothing happens when no view model or no site is bound.
            currentViewModel.Site.RemoveEPlexMasterCredentialNumber()
        End If
    End Sub


    ''' <summary>
    ''' Resets both inputs and removes any error that SetEPlexMasterCredential_Click marked on
    ''' TestGrid, so a fresh entry starts with no error shown.
    ''' </summary>
    Private Sub ClearEPlexMasterCredentialPopUp()
        Me.BatchNumberTxt.Text = String.Empty
        Me.CardNumberTxt.Text = String.Empty

        Call Validation.ClearInvalid(TestGrid.GetBindingExpression(Grid.BindingGroupProperty))
    End Sub


    ''' <summary>
    ''' Copies user clicks in the editable grid into the view model, one AddUser or RemoveUser per
    ''' changed row. The handler is attached only after initializeSelectedUsers has reselected the
    ''' assigned users, so that reselection never reaches AddUser.
    ''' </summary>
    Private Sub UserGridView_SelectionChanged(sender As System.Object, e As SelectionChangeEventArgs)

        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)

        'Add selected users
        If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
            For Each item In e.AddedItems
                Dim user As ValvivioPrincipal = CType(item, ValvivioPrincipal)
                currentViewModel.AddUser(user)
            Next
            For Each item In e.RemovedItems
                Dim user As ValvivioPrincipal = CType(item, ValvivioPrincipal)
                currentViewModel.RemoveUser(user)
            Next
        End If
    End Sub

    ''' <summary>
    ''' The assigned users are reloaded only when the shown site is among the principal's enrolled
    ''' sites; the grids are rebuilt in every case.
    ''' </summary>
    Private Sub UserGridView_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs)

        'Refresh the user list every time this page loads
        'New users have been created on other client comps and should be included in the list
        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
            Dim user As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            ' Assumes the principal is a ValvivioPrincipal whenever a site is bound.
            If CType(user.EnrolledSites, Collection(Of Site)).Contains(currentViewModel.Site) Then
                currentViewModel.Site.AssignedUsers.Refresh(False)
            End If
        End If
        'Reinitialize the DataContext
        initializeSelectedUsers()

    End Sub

    ''' <summary>
    ''' Detaches the selection handler, chooses a grid by role, reloads SiteUsers, selects each user
    ''' in the editable grid and only then attaches the handler again. This keeps the reselection
    ''' from being recorded as user changes.
    ''' </summary>
    Private Sub initializeSelectedUsers()
        'Unregister the Selection Changed event to prevent irregular highlights
        RemoveHandler Me.UserGridView.SelectionChanged, AddressOf UserGridView_SelectionChanged

        'Bind appropriate grid for user's credentials
        Dim currentViewModel As SiteViewModel = TryCast(Me.DataContext, SiteViewModel)
        ' True only for a Master working on a new, unsaved site.
        Dim isMasterNew = If(currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing AndAlso currentViewModel.Site.IsNew AndAlso System.Threading.Thread.CurrentPrincipal.IsInRole("Master"), True, False)
        ' The editable grid is shown for a Master on a new site, or for Edit-SiteInformation plus
        ' Edit-Users plus either Master or Administrator. For example, an Administrator with
        ' Edit-SiteInformation but without Edit-Users gets the read-only grid.
        If isMasterNew OrElse (System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-SiteInformation") AndAlso (System.Threading.Thread.CurrentPrincipal.IsInRole("Master") Or System.Threading.Thread.CurrentPrincipal.IsInRole("Administrator")) AndAlso System.Threading.Thread.CurrentPrincipal.IsInRole("Edit-Users")) Then
            'View the editable grid, hide the read-only one
            Me.UserGridView.Visibility = Windows.Visibility.Visible
            Me.ViewOnlyUserGridView.Visibility = Windows.Visibility.Collapsed

            Me.UserGridView.SelectedItems.Clear() 'this does not fire the SelectionChanged event

            'Re-Initialize the items source of the editable user grid
            Dim binding As BindingExpression = UserGridView.GetBindingExpression(RadGridView.ItemsSourceProperty)
            ' Only when the editable grid's ItemsSource is bound is its binding pushed before the
            ' selection is rebuilt.
            If binding IsNot Nothing Then
                binding.UpdateSource()
            End If

            'Update DataContext of the editable user grid
            If currentViewModel IsNot Nothing AndAlso currentViewModel.Site IsNot Nothing Then
                currentViewModel.RefreshSiteUsers()
                'Mark selected sites
                For Each user In currentViewModel.SiteUsers
                    ' Each row is selected while the handler is detached, so the selection shows
                    ' the current assignment without calling AddUser.
                    Me.UserGridView.SelectedItems.Add(user)
                Next
            End If

            'Register the Selection Changed event to track the changes on the row
            AddHandler Me.UserGridView.SelectionChanged, AddressOf UserGridView_SelectionChanged

        Else
            'View the read-only grid, hide the editable one
            Me.UserGridView.Visibility = System.Windows.Visibility.Collapsed
            ' In the read-only path the selection handler stays detached, so this grid never
            ' changes assignments.
            Me.ViewOnlyUserGridView.Visibility = System.Windows.Visibility.Visible

            'Initialize the data context
            If currentViewModel IsNot Nothing Then currentViewModel.RefreshSiteUsers()

        End If

    End Sub

#Region "BestExport"
    ''' <summary>
    ''' Requires both View-SiteInformation and CanExport. A new or modified site must be saved
    ''' first. CheckBestExport fills five problem lists, and export runs only when it returns True.
    ''' </summary>
    Private Sub BestExportButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BestExportButton.Click
        ' US4035, #2, US4334- Check for permission
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("View-SiteInformation") OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanExport") Then
            HelperFunctions.DisplayErrorMessage(String.Format(Utils.GetResource("NoFeaturePermission"), Utils.GetResource("BestExport")), Utils.GetResource("BestExport"))
            Return
        End If
        ' Check for SiteViewModel
        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel Is Nothing Then
            Return
        End If

        ' Check for valid Site object
        Dim site As Site = viewModel.Site
        If site Is Nothing Then
            Return
        End If
        ' US4035, #5 - Check for changes
        If site.IsNew OrElse site.WasModified Then
            HelperFunctions.DisplayInfoMessage(Utils.GetResource("PleaseSaveChangesBeforeContinuing"), Me.Title)
            Return
        End If

        'US4070
        Dim duplicateCreds As New List(Of String)
        'US4076
        Dim duplicatePinCreds As New List(Of String)

        'US4107
        Dim duplicateFcbgWoutCardFormat As New List(Of String)

        'US4298
        Dim duplicateBdgMaxNoOfCards As New List(Of String)

        'US4133
        Dim duplicateDoorGroups As New List(Of String)

        If site.CheckBestExport(duplicateCreds, duplicatePinCreds, duplicateFcbgWoutCardFormat, duplicateBdgMaxNoOfCards, duplicateDoorGroups) Then
            BestExport(site)
        Else
            Dim msg As String = String.Empty
            If duplicateCreds.Count > 0 Then
                ' Each list shows at most five entries, each on its own line indented by three
                ' spaces. For example, eight duplicates list the first five and then add "(...
                ' +3)". Exactly five list all five with no suffix.
                msg &= String.Format(Utils.GetResource("PleaseCheckDuplicateCredentials"), String.Join($"{Environment.NewLine}   ", If(duplicateCreds.Count > 5, duplicateCreds.Take(5).ToArray(), duplicateCreds.ToArray())))
                If duplicateCreds.Count > 5 Then
                    msg &= Environment.NewLine & $"   (... +{duplicateCreds.Count - 5})"
                End If
            End If

            If duplicatePinCreds.Count > 0 Then
                ' A blank line separates sections, but only when an earlier section already wrote
                ' text, so the message never starts with blank lines.
                If msg.Length > 0 Then
                    msg &= Environment.NewLine
                    msg &= Environment.NewLine
                End If
                msg &= String.Format(Utils.GetResource("PleaseCheckCredentialPINS"), String.Join($"{Environment.NewLine}   ", If(duplicatePinCreds.Count > 5, duplicatePinCreds.Take(5).ToArray(), duplicatePinCreds.ToArray())))
                If duplicatePinCreds.Count > 5 Then
                    msg &= Environment.NewLine & $"   (... +{duplicatePinCreds.Count - 5})"
                End If
            End If

            If duplicateFcbgWoutCardFormat.Count > 0 Then
                If msg.Length > 0 Then
                    msg &= Environment.NewLine
                    msg &= Environment.NewLine
                End If
                msg &= String.Format(Utils.GetResource("PleaseCheckBestDoorGroupsWithoutCardFormats"), String.Join($"{Environment.NewLine}   ", If(duplicateFcbgWoutCardFormat.Count > 5, duplicateFcbgWoutCardFormat.Take(5).ToArray(), duplicateFcbgWoutCardFormat.ToArray())))
                If duplicateFcbgWoutCardFormat.Count > 5 Then
                    msg &= Environment.NewLine & $"   (... +{duplicateFcbgWoutCardFormat.Count - 5})"
                End If
            End If

            If duplicateBdgMaxNoOfCards.Count > 0 Then
                If msg.Length > 0 Then
                    msg &= Environment.NewLine
                    msg &= Environment.NewLine
                End If
                msg &= String.Format(Utils.GetResource("PleaseCheckBestDoorsWithMaxNoOfCards"), String.Join($"{Environment.NewLine}   ", If(duplicateBdgMaxNoOfCards.Count > 5, duplicateBdgMaxNoOfCards.Take(5).ToArray(), duplicateBdgMaxNoOfCards.ToArray())))
                If duplicateBdgMaxNoOfCards.Count > 5 Then
                    msg &= Environment.NewLine & $"   (... +{duplicateBdgMaxNoOfCards.Count - 5})"
                End If
            End If

            If duplicateDoorGroups.Count > 0 Then
                If msg.Length > 0 Then
                    msg &= Environment.NewLine
                    msg &= Environment.NewLine
                End If
                msg &= String.Format(Utils.GetResource("PleaseCheckDoorGroupsMismatchTimeZones"), String.Join($"{Environment.NewLine}   ", If(duplicateDoorGroups.Count > 5, duplicateDoorGroups.Take(5).ToArray(), duplicateDoorGroups.ToArray())))
                If duplicateDoorGroups.Count > 5 Then
                    msg &= Environment.NewLine & $"   (... +{duplicateDoorGroups.Count - 5})"
                End If
            End If

            HelperFunctions.DisplayErrorMessage(msg, Utils.GetResource("BestExport"))
        End If
    End Sub

    ''' <summary>
    ''' Steps: build the file name from the site name, cut to 20 characters by the shown helper, ask
    ''' for a folder, settle any existing file, ask for a password, export, and on success create
    ''' the hidden marker file. Cancelling any dialog ends the export quietly.
    ''' </summary>
    Private Sub BestExport(exportSite As Site)
        Dim exportFolderPath As String = String.Empty
        Dim exportFilePathName As String = String.Empty
        Dim exportFileName As String = exportSite.Name.FriendlyFileNameWithoutSpaces(20)

        ' Prompt for export folder location
        Try
            Dim dialog As New Forms.FolderBrowserDialog
            dialog.ShowNewFolderButton = True
            dialog.Description = Utils.GetResource("PleaseSelectDirectoryForExport")
            ' Cancelling the folder dialog returns before any file is touched.
            If dialog.ShowDialog = Forms.DialogResult.OK Then
                exportFolderPath = dialog.SelectedPath
            Else
                Return
            End If
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("BestExport"), Utils.GetResource("BestExport"), ex)
        End Try

        ' Export file and marker file sit side by side in the chosen folder; the export file ends
        ' with a fixed suffix that the import later splits on.
        exportFilePathName = IO.Path.Combine(exportFolderPath, exportFileName & "BESTOfflineSeries.vdb5")
        ' US4070, expose vulnerability that exists in protection of data in the cloud
        'fileAddToConfigSync created for protection of the login vulnerability so only files created or modified through the application installed on user's desktop 
        Dim fileAddToConfigSync = IO.Path.Combine(exportFolderPath, "_BESTTransportSync.dat")

        'Check if selected folder already contains a file with the same name. This is decided here so that the export func. returns results that can be used on multiple GUI's
        Try
            ' An existing file with history in the database is refused outright. Otherwise the
            ' user must confirm, with No as the default. The old file is then deleted, and an
            ' IOException, such as a file in use, ends the export.
            If IO.File.Exists(exportFilePathName) Then
                'Because user can/have put away site, test if the DB has existing history field that matches the file being exported.
                If exportSite.BestHasHistory(exportFilePathName, exportFileName) Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("ExportFileHasHistory"), Utils.GetResource("BestExport"))
                    Return
                End If
                'Ask the user if they want to overwrite the file they see
                Dim boxResult As MessageBoxResult = MessageBox.Show(Utils.GetResource("ExportFileAlreadyExistOverwriteIt") & Environment.NewLine & Environment.NewLine &
                                    Utils.GetResource("DoYouWishToContinue"),
                                    Utils.GetResource("BestExport"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)
                If boxResult = MessageBoxResult.Yes Then
                    Try
                        My.Computer.FileSystem.DeleteFile(exportFilePathName)
                    Catch ex As System.IO.IOException
                        MessageBox.Show(Utils.GetResource("BestExportFileInUse"), Utils.GetResource("BestExport"), MessageBoxButton.OK)
                        Return
                    End Try
                Else
                    Return
                End If

            End If
        Catch ex As ValvivioDatabaseException
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("BestExport"), Utils.GetResource("BestExport"), ex)
            Return
        End Try

        Try
            Dim password = String.Empty

            ' Prompt for password and validate
            If GetLoginInfo(Utils.GetResource("BestExport"), password) Then
                If String.IsNullOrWhiteSpace(password) Then
                    Return
                End If
            Else
                Return
            End If

            Dim result As Boolean = False

            Using New WaitCursor
                ' Runs under the wait cursor. The marker file is created only after a successful
                ' export, and only when it is not already there.
                result = exportSite.BestExport(exportFilePathName, exportFileName, password)
                ' US4070 Create a file in the main protected data that allows the application to distinquish between files create/modified by user's own application
                If result Then
                    If Not IO.File.Exists(fileAddToConfigSync) Then
                        ' The empty Using body creates or truncates a zero-length file and closes
                        ' it straight away.
                        Using fs As System.IO.FileStream = New IO.FileStream(fileAddToConfigSync, IO.FileMode.Create)
                        End Using
                        Dim fi As System.IO.FileInfo = New IO.FileInfo(fileAddToConfigSync)
                        ' Assigning Attributes replaces all existing attributes with Hidden alone.
                        fi.Attributes = IO.FileAttributes.Hidden
                    End If
                End If
            End Using
            If result Then
                HelperFunctions.DisplayInfoMessage(Utils.GetResource("ExportFinished"), Utils.GetResource("BestExport"))
            Else
                MessageBox.Show(Utils.GetResource("ErrorEncounteredDuringExport"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As ValvivioDatabaseException
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringExport"), Utils.GetResource("BestExport"), ex)
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringExport"), Utils.GetResource("BestExport"), ex)
        End Try

    End Sub

    ''' <summary>
    ''' Mirrors the export gate: View-SiteInformation plus CanImport, and a saved, unmodified site.
    ''' The user then picks a file and enters a password, and the site checks and applies the
    ''' import.
    ''' </summary>
    Private Sub BestImportButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles BestImportButton.Click
        ' US4036, #2 - Check for permission
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("View-SiteInformation") OrElse Not System.Threading.Thread.CurrentPrincipal.IsInRole("CanImport") Then
            HelperFunctions.DisplayErrorMessage(String.Format(Utils.GetResource("NoFeaturePermission"), Utils.GetResource("BestImport")), Utils.GetResource("BestImport"))
            Return
        End If
        ' Check for SiteViewModel
        Dim viewModel = TryCast(Me.DataContext, SiteViewModel)
        If viewModel Is Nothing Then
            Return
        End If
        ' Check for valid Site object
        Dim site As Site = viewModel.Site
        If site Is Nothing Then
            Return
        End If
        ' US4036, #5 - Check for changes
        If site.IsNew OrElse site.WasModified Then
            HelperFunctions.DisplayInfoMessage(Utils.GetResource("PleaseSaveChangesBeforeContinuing"), Me.Title)
            Return
        End If
        ' User Story #4290
        Dim importFilePathName As String = String.Empty
        Dim importFileName As String = String.Empty
        Dim importFolderName As String = String.Empty

        Try
            ' Get the import file from the user
            Dim dialog As New Microsoft.Win32.OpenFileDialog()
            ' Only files with the transport extension are offered.
            dialog.Filter = "Best Transport|*.vdb5"
            dialog.Title = Utils.GetResource("PleaseSelectImportFile")
            If dialog.ShowDialog().GetValueOrDefault() Then
                importFilePathName = dialog.FileName
                importFileName = dialog.SafeFileName
                importFolderName = IO.Path.GetDirectoryName(importFilePathName)
            Else
                ' User clicked Cancel
                Return
            End If

            ' Text before the fixed suffix is taken as the site name. For example,
            ' "MainBESTOfflineSeries.vdb5" gives "Main".
            Dim siteName As String = Split(importFileName, "BESTOfflineSeries.vdb5")(0)
            Dim password = String.Empty

            ' Prompt for password and validate
            If GetLoginInfo(Utils.GetResource("BestImport"), password) Then
                If String.IsNullOrWhiteSpace(password) Then
                    Return
                End If
            Else
                Return
            End If

            Dim validationErrors As New List(Of ValvivioValidationError)
            Using New WaitCursor
                Try
                    ' CheckBestImport must pass before BestImport runs. After a successful import,
                    ' the file is copied to a name with a yyyy-MM-dd HHmm timestamp, overwriting
                    ' any file of that name, and the site's Best history is then deleted.
                    If site.CheckBestImport(importFilePathName, siteName, password, validationErrors) Then
                        If site.BestImport() Then
                            Dim copyFileName As String = $"{importFolderName}\{siteName}BESTOfflineSeries {Now.ToString("yyyy-MM-dd HHmm")}.vdb5"
                            Try
                                IO.File.Copy(importFilePathName, copyFileName, True)
                                site.DeleteBestHistory()
                                HelperFunctions.DisplayInfoMessage($"{Environment.NewLine}{Utils.GetResource("ImportFinished")}{Environment.NewLine}{Environment.NewLine}{Utils.GetResource("DatabaseBackupCompleted")}{Environment.NewLine}{Environment.NewLine}{String.Format(Utils.GetResource("BackupFilePath"), copyFileName)}", Utils.GetResource("BestImport"))
                            Catch ex As UnauthorizedAccessException
                                HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringImport"), Utils.GetResource("BestImport"), ex)
                            Catch ex As Exception
                                HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringImport"), Utils.GetResource("BestImport"), ex)
                            End Try
                        Else
                            HelperFunctions.DisplayErrorMessage(Utils.GetResource("ErrorEncounteredDuringImport"), Utils.GetResource("BestImport"))
                        End If
                    End If
                Catch ex As System.Security.Cryptography.CryptographicException
                    HelperFunctions.DisplayExceptionMessage(Utils.GetResource("BestFileTampered"), Utils.GetResource("BestImport"), ex)
                Catch ex As ValvivioValidationException
                    HelperFunctions.DisplayErrorMessage(ex.Message, Utils.GetResource("BestImport"))
                Catch ex As ArgumentNullException
                    HelperFunctions.DisplayInfoMessage(ex.Message, Utils.GetResource("BestImport"))
                Catch ex As Exception
                    HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringImport"), Utils.GetResource("BestImport"), ex)
                End Try
            End Using
        Catch ex As Exception
            HelperFunctions.DisplayExceptionMessage(Utils.GetResource("ErrorEncounteredDuringImport"), Utils.GetResource("BestImport"), ex)
        End Try

    End Sub

    ''' <summary>
    ''' The group is shown only when the site has Best door groups and the principal holds
    ''' View-SiteInformation. Each button is enabled by its own role. For example, CanExport without
    ''' CanImport shows both buttons with only Export enabled.
    ''' </summary>
    Private Sub CheckBestVisibility()
        Dim site As Site = TryCast(Me.DataContext, SiteViewModel).Site
        If site Is Nothing Then
            BestExportGroupBox.Visibility = Windows.Visibility.Collapsed
            Return
        End If
        If site.BestDoorGroups.Count > 0 Then
            BestExportGroupBox.Visibility = Windows.Visibility.Visible
            Dim kp = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
            If kp IsNot Nothing AndAlso kp.IsInRole("View-SiteInformation") Then
                If kp.IsInRole("CanExport") Then
                    BestExportButton.IsEnabled = True
                Else
                    BestExportButton.IsEnabled = False
                End If
                If kp.IsInRole("CanImport") Then
                    BestImportButton.IsEnabled = True
                Else
                    BestImportButton.IsEnabled = False
                End If
            Else
                BestExportGroupBox.Visibility = Windows.Visibility.Collapsed
            End If
        Else
            BestExportGroupBox.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Returns False when the dialog is cancelled. Otherwise it returns True and hands back the
    ''' entered password by reference, which may be blank, so callers reject blank passwords
    ''' themselves. The dialog uses a fixed 400 by 300 size with SizeToContent Manual.
    ''' </summary>
    Private Function GetLoginInfo(dialogTitle As String, ByRef password As String) As Boolean
        Dim passwordControlDlg As New ValvivioDialogWindow
        If stylesDictionary.Source Is Nothing Then
            stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
        End If
        Dim LoginVw As New LoginDialogViewModel
        passwordControlDlg.DataContext = LoginVw
        passwordControlDlg.Title = dialogTitle
        passwordControlDlg.Style = CType(stylesDictionary("LoginDialogStyle"), Style)
        passwordControlDlg.Height = 300
        passwordControlDlg.Width = 400
        passwordControlDlg.SizeToContent = SizeToContent.Manual
        passwordControlDlg.ShowDialog()
        If LoginVw.WasCancelled Then
            Return False
        End If
        password = LoginVw.UserPassword
        Return True
    End Function
#End Region

    ''' <summary>
    ''' Acts only while the page is hosted by a NavigationService. The shown site must be flagged
    ''' WasDeleted and no longer be among the principal's enrolled sites. The page then informs the
    ''' user, refreshes the main window's map, clears the DataContext and goes back. Returns True
    ''' only in that case.
    ''' </summary>
    Private Function CheckSiteDeleted() As Boolean
        Dim isDeleted As Boolean = False

        If NavigationService IsNot Nothing Then

            ' Check if the site has been deleted and leave the setup page if necessary.
            If Me.DataContext IsNot Nothing AndAlso
                TypeOf Me.DataContext Is SiteViewModel AndAlso
                CType(Me.DataContext, SiteViewModel).Site IsNot Nothing AndAlso
                CType(Me.DataContext, SiteViewModel).Site.WasDeleted Then

                Dim currentUser As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
                If currentUser IsNot Nothing AndAlso Not CType(currentUser.EnrolledSites, Collection(Of Site)).Contains(CType(Me.DataContext, SiteViewModel).Site) Then

                    MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("SiteDeletedMessage", Nothing), String), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                    isDeleted = True
                    ' The map refresh is done while the site can still be read from the
                    ' DataContext, before it is cleared below.
                    CType(Application.Current.MainWindow, MainWindow).RefreshActiveMapWindow(CType(Me.DataContext, SiteViewModel).Site)

                    ' Clearing the DataContext raises DataContextChanged, which rebuilds the user
                    ' grids with no view model before the page goes back.
                    Me.DataContext = Nothing
                    NavigationService.GoBack()

                End If
            End If

        End If

        Return isDeleted
    End Function

    ''' <summary>
    ''' Opens a named topic in the application's compiled help file with no owner window.
    ''' </summary>
    Private Sub FirmwareInformation(sender As System.Object, e As System.Windows.RoutedEventArgs)
        ' Launching Firmware Notice section of Help file to display information on firmware requirements and update procedures
        Forms.Help.ShowHelp(Nothing, "AuroraClient.chm", Forms.HelpNavigator.Topic, "New_Firmware.htm")
    End Sub
End Class
