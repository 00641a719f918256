' Lets a user list, add, delete and edit the transaction settings of one site on a page with a
' search tab (index 0) and details tabs. The details view's DataContext holds the
' TransactionSettings being edited, and Save, ConfirmExit, Refresh and the escalation and view
' filter handlers all act on that object. PreviousTabIndex records the last accepted tab, so
' leaving the details tabs can be refused and undone. SearchDisplayed and DetailsDisplayed report
' which side is showing. The site-level handlers read the site from a SiteViewModel DataContext,
' which Initialize supplies, and a Navigating handler asks ConfirmExit before the page can be
' left.
Imports System.Reflection
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

Public Class TransactionSetup
    Inherits Page
    Implements System.ComponentModel.INotifyPropertyChanged, IAuroraSetupControl

#Region "Events"
    ''' <summary>
    ''' Raised when the search tab becomes the shown tab: on Loaded, in Initialize, and after an
    ''' accepted tab change to index 0.
    ''' </summary>
    Public Event SearchDisplayed()
    ''' <summary>
    ''' Raised after an accepted tab change to any tab past the first.
    ''' </summary>
    Public Event DetailsDisplayed()
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Index of the last accepted tab. SelectionChanged compares against it to ignore repeated
    ''' events and restores it when a change is refused. Zero means the search tab, which can be
    ''' left without confirmation.
    ''' </summary>
    Private PreviousTabIndex As Integer = 0
#End Region

#Region "Fields"
    ''' <summary>
    ''' Created with this page as Owner. It is exposed through PageManager and receives the site
    ''' listing's selection changes.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}
#End Region

#Region "Initialization"
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Refreshes the permission-bound controls, returns to the search tab, subscribes the
    ''' navigation guard and focuses the grid.
    ''' </summary>
    Private Sub TransactionSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        ' Set status of preview selected index
        PreviousTabIndex = 0
        TransactionSettingsTabs.SelectedIndex = 0

        RaiseEvent SearchDisplayed()
        ' NavigationService_Navigating removes this handler once navigation is allowed.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Me.TransactionSettingsGridView.Focus()

    End Sub

    ''' <summary>
    ''' Calls UpdateTarget on bindings of controls whose visibility or enabled state is bound, so
    ''' they re-read their sources when the page loads.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        AddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
        DeleteColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()
        NameDockPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        AddViewFilterButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        ' Delete buttons sit inside item templates, so each one is found in its generated
        ' container. Items with no generated container yet are skipped.
        For Each item In ViewFilterListBox.Items
            Dim listBoxItem = CType(ViewFilterListBox.ItemContainerGenerator.ContainerFromItem(item), ListBoxItem)
            If listBoxItem Is Nothing Then Continue For
            Dim button = HelperFunctions.FindChildByName(Of Button)(listBoxItem, "DeleteViewFilterButton")
            If button Is Nothing Then Continue For
            button.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Next
        AddEscalationButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        For Each item In EscalationListBox.Items
            Dim listBoxItem = CType(EscalationListBox.ItemContainerGenerator.ContainerFromItem(item), ListBoxItem)
            If listBoxItem Is Nothing Then Continue For
            Dim button = HelperFunctions.FindChildByName(Of Button)(listBoxItem, "DeleteEscalationButton")
            If button Is Nothing Then Continue For
            button.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        Next
    End Sub

#End Region

#Region "TransactionSettings Methods"
    ''' <summary>
    ''' A new site context clears the grid selection and returns to the search tab, so nothing
    ''' selected for the previous context stays on screen.
    ''' </summary>
    Private Sub TransactionSetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If Me.DataContext Is Nothing Then Return

        Me.TransactionSettingsGridView.SelectedItem = Nothing
        Me.TransactionSettingsGridView.SelectedItems.Clear()

        Dim SearchTab = CType(Me.TransactionSettingsTabs.FindName("SearchTab"), TabItem)

        ' This selection goes through TransactionSettingsTabs_SelectionChanged, so leaving a
        ' details tab can still prompt ConfirmExit.
        Me.TransactionSettingsTabs.SelectedItem = SearchTab
    End Sub
    ''' <summary>
    ''' Selection events from nested selectors inside the tabs bubble up to this handler. Only
    ''' events raised by the tab control itself are processed.
    ''' </summary>
    Private Sub TransactionSettingsTabs_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles TransactionSettingsTabs.SelectionChanged
        If Object.Equals(e.OriginalSource, TransactionSettingsTabs) Then
            If PreviousTabIndex <> TransactionSettingsTabs.SelectedIndex Then
                ' The change is refused when the database is unreachable, or when leaving a
                ' details tab and ConfirmExit returns False. Example: on tab 1 with unsaved edits,
                ' picking tab 0 and answering Cancel sets SelectedIndex back to 1. That re-entry
                ' equals PreviousTabIndex, so it does nothing.
                If DatabaseState.CanConnect = False OrElse (PreviousTabIndex > 0 AndAlso Not ConfirmExit()) Then
                    TransactionSettingsTabs.SelectedIndex = PreviousTabIndex
                Else
                    PreviousTabIndex = TransactionSettingsTabs.SelectedIndex
                    If TransactionSettingsTabs.SelectedIndex <= 0 Then
                        RaiseEvent SearchDisplayed()
                    Else
                        RaiseEvent DetailsDisplayed()
                    End If
                End If
            End If
            ' Marked handled so the tab control's selection event doesn't bubble further up.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Opens the double-clicked row's settings in the details tab. Double-clicks on elements whose
    ''' DataContext isn't a TransactionSettings are ignored.
    ''' </summary>
    Private Sub TransactionSettingsGridView_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles TransactionSettingsGridView.MouseDoubleClick
        Dim frameworkElement = TryCast(e.OriginalSource, FrameworkElement)
        Dim TransactionSettings = TryCast(frameworkElement.DataContext, TransactionSettings)
        If TransactionSettings Is Nothing = False Then
            Dim DetailsTab = CType(Me.TransactionSettingsTabs.FindName("DetailsTab"), TabItem)
            Me.TransactionSettingsTabs.SelectedItem = DetailsTab
            Me.TransactionSettingsDetails.DataContext = TransactionSettings
            ' LoadAll is called each time an item is opened this way, after it becomes the details
            ' DataContext.
            TransactionSettings.LoadAll()
        End If
    End Sub
    ''' <summary>
    ''' Attached from markup rather than Handles. A double-click on a device transaction opens its
    ''' Parent settings in the details tab, with the same steps as the main grid handler.
    ''' </summary>
    Private Sub TransactionSettingsGridViewDetail_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Dim frameworkElement = TryCast(e.OriginalSource, FrameworkElement)
        Dim deviceTransaction = TryCast(frameworkElement.DataContext, DeviceTransaction)
        If deviceTransaction Is Nothing Then Return
        Dim TransactionSettings = CType(deviceTransaction.Parent, TransactionSettings)
        If TransactionSettings Is Nothing = False Then
            Dim DetailsTab = CType(Me.TransactionSettingsTabs.FindName("DetailsTab"), TabItem)
            Me.TransactionSettingsTabs.SelectedItem = DetailsTab
            Me.TransactionSettingsDetails.DataContext = TransactionSettings
            TransactionSettings.LoadAll()
        End If
    End Sub
    ''' <summary>
    ''' Creates a new item through the site's TransactionSettings collection and makes it the
    ''' details DataContext, so a later Save or ConfirmExit acts on it.
    ''' </summary>
    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        If DatabaseState.CanConnect = False Then
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        ' Missing edit rights raise SecurityException, and a dropped connection raises
        ' ValvivioDatabaseConnectionLostException. Each is shown as a message instead of
        ' propagating.
        Try
            Dim Site = TryCast(Me.DataContext, SiteViewModel).Site
            If Site Is Nothing Then Return
            If Site.TransactionSettings Is Nothing Then Return
            Dim TransactionSettings = Site.TransactionSettings.Create

            Dim DetailsTab = CType(Me.TransactionSettingsTabs.FindName("DetailsTab"), TabItem)
            Me.TransactionSettingsDetails.DataContext = TransactionSettings
            Me.TransactionSettingsTabs.SelectedItem = DetailsTab
        Catch ex As SecurityException
            System.Windows.MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToAdd"), Utils.GetResource("EventSettings")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub
    ''' <summary>
    ''' Attached to the row template's delete button, whose DataContext is that row's settings item.
    ''' </summary>
    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If DatabaseState.CanConnect = False Then
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Try
            Dim Site = TryCast(Me.DataContext, SiteViewModel).Site
            If Site Is Nothing Then Return
            Dim button = CType(sender, Button)
            Dim SelectedEventSettings = CType(button.DataContext, TransactionSettings)
            If SelectedEventSettings Is Nothing Then Return
            ' Only after the user confirms is the item removed. The details DataContext is then
            ' cleared so it no longer points at the removed item.
            If HelperFunctions.ConfirmInstantDelete(Utils.GetResource("EventSettings"), SelectedEventSettings.Name, Me.Title) Then
                ' WaitCursor shows a busy cursor until the Using block disposes it.
                Using New WaitCursor
                    Site.TransactionSettings.Remove(SelectedEventSettings)
                    Me.TransactionSettingsDetails.DataContext = Nothing
                End Using
            End If
        Catch ex As SecurityException
            System.Windows.MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete"), Utils.GetResource("EventSettings")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when the details item passed both validations and was saved, possibly
    ''' after a concurrency retry. Every other path shows a message and returns False.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        If DatabaseState.CanConnect = False Then
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If


        ' The edit role is checked before validation runs.
        If CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-EventSettings") = False Then
            System.Windows.MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), Utils.GetResource("EventSettings")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If
        Dim TransactionSettings = TryCast(Me.TransactionSettingsDetails.DataContext, TransactionSettings)
        If TransactionSettings Is Nothing Then Return False
        Dim Errors As New List(Of String)()
        Dim ValidationErrors As New List(Of ValvivioValidationError)()
        Dim Success = False
        Try

            ' Uses And rather than AndAlso, so both checks always run. Binding errors from the
            ' tabs collect in Errors and model errors in ValidationErrors, and a failure reports
            ' both lists together.
            If (ValidationHelper.IsValid(Me.TransactionSettingsTabs, Errors) And TransactionSettings.Validate(ValidationErrors)) = True Then
                Try
                    TransactionSettings.Save()
                    Me.AssignDevicesAndTransactions.Refresh()
                    Success = True
                Catch ex As SecurityException
                    System.Windows.MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), Utils.GetResource("EventSettings")), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioValidationException
                    ValidationHelper.RevalidateBindings(Me.TransactionSettingsTabs, ex.InvalidPropertyErrors)
                    System.Windows.MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioConcurrencyException
                    Dim title = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle"))
                    Dim message = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage"))
                    ' No refreshes with False and leaves Success False. Yes refreshes with True
                    ' and calls Save again, and that call's result becomes this one's. A repeated
                    ' conflict therefore asks again.
                    If MessageBox.Show(message, title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        TransactionSettings.Refresh(False)
                    Else
                        TransactionSettings.Refresh(True)
                        Success = Save()
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            Else
                ValidationHelper.RevalidateBindings(Me.TransactionSettingsTabs, ValidationErrors)
                For Each validationError In ValidationErrors
                    Dim message As String
                    ' The message is prefixed with the instance's Name when its type has a Name
                    ' property that isn't blank, and with the type name otherwise. Example: Name
                    ' "Door A" and error "Required" give "Door A: Required".
                    If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                        message = String.Format("{0}: {1}", validationError.Instance.Name, validationError.ErrorMessage)
                    Else
                        message = String.Format("{0}: {1}", validationError.Instance.GetType().Name, validationError.ErrorMessage)
                    End If
                    ' A message already present from binding validation isn't added twice.
                    If Errors.Contains(message) = False Then Errors.Add(message)
                Next

                ' All messages are shown in one box, one per line.
                Dim messageBuilder As New System.Text.StringBuilder()
                For Each [error] As String In Errors
                    messageBuilder.AppendLine([error])
                Next
                System.Windows.MessageBox.Show(messageBuilder.ToString(), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch ex As ValvivioDatabaseConnectionLostException
            System.Windows.MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionSaveFail")), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost")), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return Success
    End Function
    ''' <summary>
    ''' On the search tab, reloads the site's panels and its settings collection. On a details tab,
    ''' refreshes only the edited item and the assignment view, and does nothing when no item is
    ''' loaded.
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        If Me.SearchTab.IsSelected Then
            Dim siteVM = TryCast(Me.DataContext, SiteViewModel)
            siteVM.Site.RefreshPanels()
            siteVM.Site.TransactionSettings.Refresh(False)
        Else
            Dim TransactionSettings = TryCast(Me.TransactionSettingsDetails.DataContext, TransactionSettings)
            If TransactionSettings Is Nothing Then Return
            TransactionSettings.Refresh(True)
            Me.AssignDevicesAndTransactions.Refresh()
        End If
    End Sub
    ''' <summary>
    ''' Returns True when nothing would be lost: no item, no modifications, No (changes rejected),
    ''' or Yes followed by a successful Save. Cancel, or a failed Save, returns False and leaves the
    ''' tab unchanged.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim transactionSettings = TryCast(TransactionSettingsDetails.DataContext, TransactionSettings)
        If transactionSettings Is Nothing Then Return True
        Dim canExit = True
        If transactionSettings.WasModified Then
            Select Case MessageBox.Show(String.Format(LocalizationExtension.GetResource("SaveChangesToQuestion"), transactionSettings.Name), CStr(LocalizationExtension.GetResource("ConfirmExit")), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    Using New WaitCursor
                        canExit = Save()
                    End Using
                Case MessageBoxResult.No
                    Using New WaitCursor
                        transactionSettings.RejectChanges()
                    End Using
                Case Else
                    canExit = False
            End Select
        End If
        ' When leaving is allowed, the search tab is selected.
        If canExit Then
            Dim searchTab = CType(Me.TransactionSettingsTabs.FindName("SearchTab"), TabItem)
            Me.TransactionSettingsTabs.SelectedItem = searchTab
        End If
        Return canExit
    End Function

#End Region

#Region "Escalation Methods"
    ''' <summary>
    ''' Creates an escalation in the edited item and selects it in the list. Nothing happens when
    ''' there is no item or its Escalations collection is Nothing.
    ''' </summary>
    Private Sub AddEscalationButton_Click(sender As Object, e As RoutedEventArgs) Handles AddEscalationButton.Click
        Dim transactionSettings = TryCast(TransactionSettingsDetails.DataContext, TransactionSettings)
        If transactionSettings Is Nothing Then Return
        If transactionSettings.Escalations IsNot Nothing = True Then EscalationListBox.SelectedItem = transactionSettings.Escalations.Create()
    End Sub

    ''' <summary>
    ''' Attached from the row template. After confirmation, removes the escalation bound to the
    ''' clicked button from the edited item.
    ''' </summary>
    Private Sub DeleteEscalationButton_Click(sender As Object, e As RoutedEventArgs)
        Dim transactionSettings = TryCast(TransactionSettingsDetails.DataContext, TransactionSettings)
        If transactionSettings Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(Utils.GetResource("Escalation"), Me.Title) Then transactionSettings.Escalations.Remove(CType(CType(sender, Button).DataContext, Escalation))
    End Sub
#End Region

#Region "View Filters Methods"

    ''' <summary>
    ''' Creates a view filter in the edited item and selects it in the list. Nothing happens when
    ''' there is no item or its ViewFilters collection is Nothing.
    ''' </summary>
    Private Sub AddViewFilterButton_Click(sender As Object, e As RoutedEventArgs) Handles AddViewFilterButton.Click
        Dim transactionSettings = TryCast(TransactionSettingsDetails.DataContext, TransactionSettings)
        If transactionSettings Is Nothing Then Return
        If transactionSettings.ViewFilters IsNot Nothing = True Then ViewFilterListBox.SelectedItem = transactionSettings.ViewFilters.Create()
    End Sub

    ''' <summary>
    ''' Attached from the row template. After confirmation, removes the view filter bound to the
    ''' clicked button from the edited item.
    ''' </summary>
    Private Sub DeleteViewFilterButton_Click(sender As Object, e As RoutedEventArgs)
        Dim transactionSettings = TryCast(TransactionSettingsDetails.DataContext, transactionSettings)
        If transactionSettings Is Nothing Then Return
        If HelperFunctions.ConfirmDeleteType(Utils.GetResource("ViewFilter"), Me.Title) Then transactionSettings.ViewFilters.Remove(CType(CType(sender, Button).DataContext, ViewFilter))
    End Sub
#End Region

#Region "IAuroraSetupControl Methods"
    ''' <summary>
    ''' The manager was created with this page as its Owner.
    ''' </summary>
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Binds the page to the site through a new SiteViewModel, matches the site listing's selection
    ''' to it and resets to the search tab. PreviousTabIndex is reset first, so this move to index 0
    ''' triggers no ConfirmExit prompt.
    ''' </summary>
    Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Me.DataContext = New SiteViewModel(site)
        Me.SitesListing.SelectedItem = site
        Me.PreviousTabIndex = 0
        Me.TransactionSettingsTabs.SelectedIndex = 0
        RaiseEvent SearchDisplayed()
    End Sub
#End Region

#Region "Sites Listing Methods"
    ''' <summary>
    ''' The page manager handles the site change, then the page moves to the first tab through the
    ''' normal tab selection path.
    ''' </summary>
    Private Sub SitesListing_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        _pageManager.SitesListing_SelectionChanged(sender, e)
        Me.TransactionSettingsTabs.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Navigation is allowed only when the database is reachable and ConfirmExit agrees. The
    ''' handler then unsubscribes, so later navigation isn't checked again. Because of OrElse
    ''' short-circuiting, no prompt appears when disconnected, and navigation is cancelled.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub
#End Region

End Class
