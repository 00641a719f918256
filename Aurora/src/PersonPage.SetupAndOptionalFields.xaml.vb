' Sets up the person editing page. A shared static constructor builds page-wide view-model
' collections for common optional fields, site enrolment, credential sites and preview fields from
' application settings and the current principal. Each page points those view models at whichever
' Person becomes its DataContext. Initialized subscribes to settings and preference collections so
' the view models follow later additions and removals, Loaded restores selections and refreshes
' permission-driven bindings, and the Navigating handler either cancels leaving or clears
' per-person state. Because the collections are Shared, every page instance works on the same view
' models, and binding a new person repoints them all.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation
Imports System.Windows.Threading
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Partial Public Class PersonPage
    Inherits Page

#Region " Private "
    ''' <summary>
    ''' Shared RoutedCommand instances give command bindings one fixed identity, so every PersonPage
    ''' instance reacts to the same command objects.
    ''' </summary>
    Public Shared SiteChangeCommand As New RoutedCommand
    Public Shared AddPersonCommand As New RoutedCommand
    Public Shared RemovePersonCommand As New RoutedCommand
    Public Shared PreviousPersonCommand As New RoutedCommand
    Public Shared NextPersonCommand As New RoutedCommand
    Public Shared AddCredentialFromTransactionCommand As New RoutedCommand
    Public Shared PrintVisitorCardCommand As New RoutedCommand
    Public Shared ScanCommand As New RoutedCommand
    Public Shared OpenMobileBLECredentialsFileCommand As New RoutedCommand
    Public Shared SendToPhoneCommand As New RoutedCommand

#End Region

#Region " Shared "

    ''' <summary>
    ''' Runs once per application domain, before first use of PersonPage, so the collections it
    ''' fills are built from the settings and principal present at that moment; later changes reach
    ''' them only through the CollectionChanged handlers attached in PersonPage_Initialized.
    ''' </summary>
    Shared Sub New()
        _credentialsiteVMs = New ObservableCollection(Of CredentialSiteViewModel)
        ' The sort goes on the collection's default view, which is the view WPF hands to any
        ' control bound directly to the collection, so those controls show sites in SiteName order
        ' without any per-page sorting.
        CollectionViewSource.GetDefaultView(_credentialsiteVMs).SortDescriptions.Add(New SortDescription("SiteName", ListSortDirection.Ascending))
        _personfieldVMs = New ObservableCollection(Of PersonOptionalFieldViewModel)
        CollectionViewSource.GetDefaultView(_personfieldVMs).SortDescriptions.Add(New SortDescription("OptionalFieldName", ListSortDirection.Ascending))
        _personsiteVMs = New ObservableCollection(Of PersonSiteViewModel)
        CollectionViewSource.GetDefaultView(_personsiteVMs).SortDescriptions.Add(New SortDescription("SiteName", ListSortDirection.Ascending))
        _previewfieldVMs = New ObservableCollection(Of PreviewOptionalFieldViewModel)
        ' Built with no Person; OnDataContextChanged assigns the person each time a page is bound.
        _transactions = New PersonTransactionViewModel

        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then
            For Each field As OptionalField In ApplicationSettings.CommonOptionalFields
                Dim pofvm As New PersonOptionalFieldViewModel(field)
                _personfieldVMs.Add(pofvm)
            Next
        End If
        ' CType throws when the current principal is not a ValvivioPrincipal, so the class needs
        ' that principal type to be in place when it is first touched.
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites IsNot Nothing Then
            For Each s As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                _credentialsiteVMs.Add(New CredentialSiteViewModel(s))
                ' Each site produces two view models, one for credential settings and one for
                ' enrolment, so both lists hold the same sites.
                _personsiteVMs.Add(New PersonSiteViewModel(s))
            Next
        End If
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences IsNot Nothing AndAlso CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields IsNot Nothing Then
            For Each pof As PreviewOptionalField In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields
                _previewfieldVMs.Add(New PreviewOptionalFieldViewModel(pof))
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns the shared instance, so every page and binding sees the same collection rather than
    ''' a copy.
    ''' </summary>
    Public Shared ReadOnly Property CredentialSiteEnrollmentPossibilities As ObservableCollection(Of CredentialSiteViewModel)
        Get
            Return _credentialsiteVMs
        End Get
    End Property

    Public Shared ReadOnly Property CommonOptionalFields As ObservableCollection(Of PersonOptionalFieldViewModel)
        Get
            Return _personfieldVMs
        End Get
    End Property

    ''' <summary>
    ''' Friend, unlike the neighbouring properties, so only code inside this assembly can reach the
    ''' enrolment view models.
    ''' </summary>
    Friend Shared ReadOnly Property SiteEnrollmentPossiblities As ObservableCollection(Of PersonSiteViewModel)
        Get
            Return _personsiteVMs
        End Get
    End Property

    Public Shared ReadOnly Property PreviewOptionalFields As ObservableCollection(Of PreviewOptionalFieldViewModel)
        Get
            Return _previewfieldVMs
        End Get
    End Property

    Public Shared ReadOnly Property Transactions As PersonTransactionViewModel
        Get
            Return _transactions
        End Get
    End Property

    ''' <summary>
    ''' Rebinds all per-person state when the page's DataContext changes; if the database cannot be
    ''' reached it stops at once, leaving the previous person and its handlers attached.
    ''' </summary>
    Private Sub OnDataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"),
                            FileAttributes.AssemblyTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If
        ' Handlers are detached from the outgoing person before the new one is attached, so edits
        ' to an old person no longer reach this page and repeated rebinding does not stack
        ' handlers.
        If _person IsNot Nothing Then
            RemoveHandler _person.PropertyChanged, AddressOf PersonPropertyChangedHandler
            If _person.Credentials IsNot Nothing Then
                RemoveHandler _person.Credentials.CollectionChanged, AddressOf CredentialCollectionChanged
            End If
            ' Resets credential editing state so an unfinished add or delete on the previous
            ' person does not carry over.
            _selectedCredential = Nothing
            _deletingCredential = False
            _addingCredential = False
        End If
        ' TryCast yields Nothing for a DataContext that is not a Person, and the block below is
        ' then skipped.
        _person = TryCast(e.NewValue, Person)
        If _person IsNot Nothing Then
            If Not _person.IsNew Then
                _person.Refresh(False)
                'if the person is being reloaded, the whatever was previously typed in was not committed and is junk, so no need to save
            End If
            'if the person is new, the credential info databinding needs to be manually updated when the person is bound, otherwise the button states will be wrong (there are new credentials not yet committed). This isn't a problem with persons that have just committed credentials because the update credential collection changed handler will update the bindings (see code below)
            If _person.IsNew Then BindingOperations.GetBindingExpressionBase(CredentialInfo, DataContextProperty).UpdateTarget()

            AddHandler _person.PropertyChanged, AddressOf PersonPropertyChangedHandler
            If _person.Credentials IsNot Nothing Then
                AddHandler _person.Credentials.CollectionChanged, AddressOf CredentialCollectionChanged
            End If

            'bind the person to the fields
            For Each pofvm In _personfieldVMs
                ' The view models are Shared, so this repoints them for every page instance, not
                ' just this one.
                pofvm.Person = _person
            Next
            For Each psvm In _personsiteVMs
                psvm.Person = _person
            Next
            For Each pvm In _previewfieldVMs
                pvm.Person = _person
            Next
            'Sort, but only if there are things to sort.
            Dim view As ICollectionView
            ' GetDefaultView returns Nothing for a Nothing source, hence the check before sorting.
            view = CollectionViewSource.GetDefaultView(_person.Credentials)
            If view IsNot Nothing Then
                ' The default view belongs to the credentials collection and outlives this call,
                ' so clearing first keeps a rebind of the same person from adding a second
                ' CardNumber sort.
                view.SortDescriptions.Clear()
                view.SortDescriptions.Add(New SortDescription("CardNumber", ListSortDirection.Ascending))
            End If
            'set current credential
            SelectedCredential = If(_person.Credentials.Count > 0, view.Cast(Of Object)().ElementAtOrDefault(0), Nothing)
            ' set selected photo
            PhotoSelector.SelectedItem = _person.Photos.DefaultImage
            ' Using the default view keeps the SiteName sort set up in the static constructor.
            SiteEnrolmentGridView.ItemsSource = CollectionViewSource.GetDefaultView(_personsiteVMs)
            ' The checkbox is rebound only when it is visible and the principal is a
            ' ValvivioPrincipal; the null-conditional call skips the refresh when IsChecked has no
            ' binding.
            If EnrollInAllSitesCheckBox.IsVisible AndAlso TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
                EnrollInAllSitesCheckBox.DataContext = _person
                BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox, ToggleButton.IsCheckedProperty)?.UpdateTarget()
            End If
            OptionalFields.ItemsSource = _personsiteVMs
            _transactions.Person = _person
            ' Finds the transaction column sorted by "Date" and makes it descending, so the latest
            ' transactions come first.
            Dim DateColumn = TransactionsGrid.Columns.Where(Function(x) x.GetValue(DataGridColumn.SortMemberPathProperty) = "Date").FirstOrDefault
            If DateColumn IsNot Nothing Then
                DateColumn.SortDirection = ListSortDirection.Descending
            End If
            ' Tab names are compared after ToUpper, so a difference in case alone still counts as
            ' a match; transactions are reloaded only when that tab is showing.
            If PersonTabs.SelectedItem IsNot Nothing AndAlso
                 String.Equals(PersonTabs.SelectedItem.Name.ToString.ToUpper, TransactionsTab.Name.ToUpper) Then
                _transactions.Transactions.Refresh()
            End If
            PersonIsDeleted = _person.IsDeleted
        End If
        ' The progress control is created once per page and reused on later rebinds.
        If piCtrl Is Nothing Then
            piCtrl = New ProgressInfoControl
        End If
    End Sub

    ''' <summary>
    ''' Subscribes this page to app-wide collections so optional-field and preview view models stay
    ''' in step with settings and user preferences.
    ''' </summary>
    Private Sub PersonPage_Initialized(sender As Object, e As EventArgs)
        If Not ApplicationSettings.CommonOptionalFields Is Nothing Then AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf UpdateCommonOptionalFields
        ' Site optional field lists report through UpdatePreviewOptionalFields, which reads the
        ' owning site from the sender's Parent.
        If Not ApplicationSettings.SiteOptionalFields Is Nothing Then AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFields
        If Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences Is Nothing AndAlso Not CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields Is Nothing Then AddHandler CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.CollectionChanged, AddressOf UpdatePreviewOptionalFieldVMs

        ' The principal is captured once per page, so its Sites handler is attached only one time
        ' even if this runs again.
        If _currentPrincipal Is Nothing Then
            _currentPrincipal = Thread.CurrentPrincipal
            AddHandler _currentPrincipal.Sites.CollectionChanged, AddressOf PrincipalSitesCollectionChanged
        End If
        _dialogStylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
    End Sub

    ''' <summary>
    ''' Restores page state after the page enters the visual tree; like OnDataContextChanged it does
    ''' nothing beyond a message when the database is unreachable.
    ''' </summary>
    Private Sub PersonPage_Loaded(sender As Object, e As RoutedEventArgs)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"),
                            FileAttributes.AssemblyTitle,
                            MessageBoxButton.OK,
                            MessageBoxImage.Error)
            Exit Sub
        End If
        If _pagingSource IsNot Nothing Then
            ' Keeps the paging view's current position on the person being shown.
            _pagingSource.MoveCurrentTo(DataContext)
        End If
        If _person IsNot Nothing Then
            If _person.IsDeleted Then PersonDeleted()
        End If
        ' Forces these two bindings to re-read their sources, since their values can change while
        ' the page is away.
        CustomPersonIDFields.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        CustomPersonIDLabel.GetBindingExpression(ContentControl.ContentProperty).UpdateTarget()
        If TypeOf Thread.CurrentPrincipal Is ValvivioPrincipal Then
            ' Triggers when the principal has exactly one site or exactly one enrolled site; Sites
            ' wins when both hold. With three sites and one enrolled site, EnrolledSites(0) is
            ' used.
            If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Count = 1 OrElse TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites.Count = 1 Then
                Dim s As Site = If(TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Count = 1, TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).Sites(0), TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).EnrolledSites(0))
                If Not s Is Nothing Then
                    ' Preselects that site's default credential type both in the picker and as the
                    ' add button's DataContext.
                    OtherCredentialTypes.SelectedItem = s.DefaultCredentialType
                    AddCredential.SetValue(DataContextProperty, s.DefaultCredentialType)
                End If
            End If
        End If
        ' Attached on every Loaded and removed in NavigationService_Navigating once leaving is
        ' allowed, so each visit has one active subscription.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        AddHandler LocalizationExtension.CurrentCultureChanged, AddressOf CultureChanged
        If _person IsNot Nothing AndAlso _person.Photos.Count > 0 Then 'saw error, suspects firstTimeLoaded.notsynchronized. Enclosed it to avoid unhandled error.
            ' Applies only when nothing is selected: it starts at 0, then moves to the photo that
            ' is the same object as DefaultPhoto. With photos A, B, C and default B the index
            ' becomes 1; if no photo matches, it stays 0.
            If PhotoSelector.SelectedIndex = -1 Then
                PhotoSelector.SelectedIndex = 0
                For i = 0 To _person.Photos.Count - 1
                    If _person.Photos(i) Is _person.DefaultPhoto Then
                        PhotoSelector.SelectedIndex = i
                        Exit For
                    End If
                Next
            End If
            RefreshPhotoBinding(PhotoSelector.SelectedIndex)
        End If
        ' Syncs SelectedCredential with whatever the credential selector currently shows.
        SelectedCredential = CType(CredentialPageSelector.SelectedItem, Credential)
        MaskedPINNumber.Password = "99999"

        ' Updates dependency property bindings in xaml when permissions have changed
        UpdatePermissionBindings()

        ' Refreshing the view makes its filter and sort re-run over credential types that may have
        ' changed while the page was away.
        CType(FindResource("CredentialTypeCVS"), CollectionViewSource).View.Refresh()

        GivenName.Focus()
    End Sub

    ''' <summary>
    ''' Setting ItemsSource to Nothing and back makes the ItemsControl rebuild its item containers,
    ''' so culture-dependent text is produced again; assigning the same reference alone would not
    ''' rebuild them.
    ''' </summary>
    Private Sub CultureChanged()
        CredentialSettingsBySiteItemsControl.ItemsSource = Nothing
        CredentialSettingsBySiteItemsControl.ItemsSource = CredentialSiteEnrollmentPossibilities
        ChangeSelectedSite()
    End Sub

    ''' <summary>
    ''' Each UpdateTarget re-reads the bound source value so visibility and enabled states match the
    ''' current permissions; GetBindingExpression returns Nothing when a property is not bound, so
    ''' the unguarded calls need these bindings to exist.
    ''' </summary>
    Private Sub UpdatePermissionBindings()

        ' MainContentGrid (Left)
        PersonInfoDockPanel.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        AddPhoto.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        EditPhoto.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        DeletePhoto.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        ' PersonInfoStackPanel (PersonInfo Tab)
        PersonInfoStackPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ScanningControls.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        ' CredentialsTab
        CredentialsTab.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        ' CredentialInfoSection
        CredentialInfoSection.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        ' Guarded because AddCredential and DeleteCredential may not carry a Visibility binding.
        If AddCredential.GetBindingExpression(UIElement.VisibilityProperty) IsNot Nothing Then AddCredential.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        PrintCredential.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        If DeleteCredential.GetBindingExpression(UIElement.VisibilityProperty) IsNot Nothing Then DeleteCredential.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        BatchDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        CardNumberDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        PINDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        CredentialDescriptionDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        CloneCredential.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        ActiveCheckBox.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ' Site Codes
        ChangeSelectedSite()

        ' Optional Fields
        OptionalFieldsTab.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        CommonOptionalFieldsItemsControl.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ' SiteEnrolmentTab (SiteEnrolmentGridView)
        If OptionalFields.GetBindingExpression(UIElement.IsEnabledProperty) IsNot Nothing Then
            OptionalFields.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        End If
        CommentDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        ' ContainerFromItem returns Nothing for rows not yet generated, such as virtualized ones,
        ' so only realized rows are refreshed here; the rest evaluate their bindings when they are
        ' created.
        Dim itemsSource As IEnumerable = TryCast(SiteEnrolmentGridView.ItemsSource, IEnumerable)

        If itemsSource IsNot Nothing Then
            For Each item As Object In itemsSource
                Dim row = TryCast(SiteEnrolmentGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        IntrusionUserComboBoxColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        ' SiteVisitsTab
        Visits.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        ScheduleVisit.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()

        Dim scheduledVisits = TryCast(ScheduledVisitsGridView.ItemsSource, IEnumerable)

        If scheduledVisits IsNot Nothing Then
            For Each item As Object In scheduledVisits
                Dim row = TryCast(ScheduledVisitsGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    ' The split button sits inside the row template, so it is found by searching
                    ' the row's visual children rather than by name.
                    Dim schedVisitSplitButton As RadSplitButton = row.FindChildByType(Of RadSplitButton)()
                    If schedVisitSplitButton IsNot Nothing Then
                        schedVisitSplitButton.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                    End If
                End If
            Next
        End If

        ShowAddAttendeePopUp.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        Attendees.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        VisitCommentDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        PreviewOptionalFieldsGroupBox.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        PreviewOptionalFieldsItemsControl.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

    End Sub

    ''' <summary>
    ''' Navigation proceeds when the database is reachable and the person is deleted, or else when
    ''' ConfirmExit agrees; OrElse means ConfirmExit runs only if the first condition fails.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If (DatabaseState.CanConnect AndAlso
             PersonIsDeleted) OrElse
             ConfirmExit() Then
            ' Removing the handler here pairs with the AddHandler in PersonPage_Loaded.
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
            HelperFunctions.ResetValidationErrors(ScheduledVisitsGridView)
            _selectedCredential = Nothing
            _deletingCredential = False
            _addingCredential = False
            'I expect that this is an add
            If _person Is Nothing AndAlso (e.NavigationMode = NavigationMode.New Or e.NavigationMode = NavigationMode.Forward) Then
                ' The service is captured in a local before the page leaves the frame so the
                ' deferred call still has a target.
                Dim navService = NavigationService
                ' Deferred to Loaded priority so it runs after the navigation has finished and
                ' this page's journal entry exists; removing it then keeps Back from returning to
                ' this page.
                Dispatcher.BeginInvoke(Sub() navService.RemoveBackEntry(), DispatcherPriority.Loaded)
            End If
        Else
            ' Cancelling keeps the user on the page with their edits.
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Mirrors changes to the application's common optional fields into the shared view models;
    ''' changes made while no person is bound are dropped, and only Add and Remove are handled.
    ''' </summary>
    Private Sub UpdateCommonOptionalFields(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If _person Is Nothing Then Exit Sub
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each item As OptionalField In e.NewItems
                    ' Skips fields that already have a view model, so a repeated add does not
                    ' create duplicates.
                    If _personfieldVMs.Any(Function(x) Object.Equals(x.OptionalField, item)) Then Continue For
                    Dim pofvm = New PersonOptionalFieldViewModel(item) With {.Person = _person}
                    AddHandler pofvm.PropertyChanged, AddressOf POFVMChanged
                    _personfieldVMs.Add(pofvm)
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each item As OptionalField In e.OldItems
                    Dim prin As ValvivioPrincipal
                    For i = 0 To _personfieldVMs.Count - 1
                        ' Only the first matching view model is removed; Exit For also stops the
                        ' loop before indexes shift after RemoveAt.
                        If Object.Equals(_personfieldVMs(i).OptionalField, item) Then
                            'remove event handlers and pofvm
                            RemoveHandler _personfieldVMs(i).PropertyChanged, AddressOf POFVMChanged
                            _personfieldVMs.RemoveAt(i)
                            Exit For
                        End If
                    Next
                    ' Also drops the first preview preference that uses this field, whatever its
                    ' site; that removal raises the preference collection's event, which
                    ' UpdatePreviewOptionalFieldVMs handles by removing the matching preview view
                    ' model.
                    prin = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
                    For i = 0 To prin.Preferences.PreviewOptionalFields.Count - 1
                        If Object.Equals(prin.Preferences.PreviewOptionalFields(i).OptionalField, item) Then
                            prin.Preferences.PreviewOptionalFields.RemoveAt(i)
                            Exit For
                        End If
                    Next
                Next
        End Select
    End Sub

    ''' <summary>
    ''' Removes preview preferences that point at optional fields deleted from settings; other
    ''' actions are ignored.
    ''' </summary>
    Private Sub UpdatePreviewOptionalFields(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' A Nothing Parent marks the common field list rather than a site's list.
        Dim s As Site = CType(sender, OptionalFieldList).Parent
        Dim prin As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)
        If e.Action = NotifyCollectionChangedAction.Remove Then
            For Each item As OptionalField In e.OldItems
                ' Walks backwards so RemoveAt does not skip the entry that slides into the freed
                ' slot.
                For i = prin.Preferences.PreviewOptionalFields.Count - 1 To 0 Step -1
                    If s Is Nothing Then
                        ' For a common field every preview entry using it goes, in any site: with
                        ' entries (S1,F) and (S2,F), index 1 and then index 0 are removed.
                        If Object.Equals(item, prin.Preferences.PreviewOptionalFields(i).OptionalField) Then
                            prin.Preferences.PreviewOptionalFields.RemoveAt(i)
                        End If
                    Else
                        ' For a site field only the first entry matching both site and field is
                        ' removed: with entries (S1,F) and (S2,F) and a site of S2, only index 1
                        ' goes.
                        If Object.Equals(s, prin.Preferences.PreviewOptionalFields(i).Site) AndAlso Object.Equals(item, prin.Preferences.PreviewOptionalFields(i).OptionalField) Then
                            prin.Preferences.PreviewOptionalFields.RemoveAt(i)
                            Exit For
                        End If
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Keeps the shared preview view models in step with the user's preview preferences, skipping
    ''' duplicates on add.
    ''' </summary>
    Private Sub UpdatePreviewOptionalFieldVMs(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case NotifyCollectionChangedAction.Add
                For Each pof As PreviewOptionalField In e.NewItems
                    If _previewfieldVMs.Any(Function(x) Object.Equals(x.PreviewOptionalField, pof)) Then Continue For
                    ' New view models take the page's current DataContext as their person, so they
                    ' match those bound in OnDataContextChanged.
                    _previewfieldVMs.Add(New PreviewOptionalFieldViewModel(pof) With {.Person = DataContext})
                Next
            Case NotifyCollectionChangedAction.Remove
                For Each pof As PreviewOptionalField In e.OldItems
                    ' Removes only the first view model wrapping the removed preference.
                    For i = 0 To _previewfieldVMs.Count - 1
                        If Object.Equals(pof, _previewfieldVMs(i).PreviewOptionalField) Then
                            _previewfieldVMs.RemoveAt(i)
                            Exit For
                        End If
                    Next
                Next
        End Select
    End Sub

#End Region

#Region " Properties "

    ''' <summary>
    ''' The old view is detached from the field before it is disposed, so PagingSource never returns
    ''' a disposed view; a Nothing source leaves paging cleared.
    ''' </summary>
    Friend Sub SetPagingSource(source As System.Collections.IEnumerable)
        Dim oldView As QueryableCollectionView

        If _pagingSource IsNot Nothing Then
            oldView = _pagingSource
            _pagingSource = Nothing
            oldView.Dispose()
        End If

        _pagingSource = If(source Is Nothing, Nothing, New QueryableCollectionView(source))

        ' Raised by hand because PagingSource has no setter, so bindings re-read it only on this
        ' notification.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(PagingSource)))
    End Sub
    Public ReadOnly Property PagingSource As QueryableCollectionView
        Get
            Return _pagingSource
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Pushes a changed PINNumber into the CardPin text box; the guard skips the refresh when that
    ''' text box has no Text binding.
    ''' </summary>
    Private Sub PinChangedEventHandler(sender As Object, e As PropertyChangedEventArgs)

        If e.PropertyName = "PINNumber" Then
            If CardPin.GetBindingExpression(TextBox.TextProperty) IsNot Nothing Then
                CardPin.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
            End If
        End If

    End Sub

End Class
