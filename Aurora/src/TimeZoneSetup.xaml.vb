' Drives a WPF page that lists a site's time zone settings, lets the user add, edit, clone and
' delete them, and guards unsaved edits. The site arrives as a SiteViewModel through Initialize or
' a DataContext change. The DataContext handler builds a fresh TimeZoneViewModel (_tzvm) and
' subscribes to the site's TimeZones collection; a removal from that collection clears the item
' being edited. Selecting in TimeZoneSelector pushes the chosen setting into _tzvm and the detail
' controls, while MainTabControl switches between the search tab (index 0) and the detail tabs.
' Tab switches, selection changes, adding from the details view, cloning and navigating away all
' pass through ConfirmExit, which may call Save or reject changes before the action goes ahead.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel.DataAnnotations
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports System.Globalization
Imports System.Security
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools

''' <summary>
''' PropertyChanged is raised only for UserDefinedTimeZones, always with one cached args instance,
''' so bindings to that property re-query the filtered view.
''' </summary>
Public Class TimeZoneSetup
    Implements INotifyPropertyChanged, IAuroraSetupControl

#Region "Class Level Declarations"

    ''' <summary>
    ''' Last tab index the user was allowed to stay on. MainTabControl_SelectionChanged compares
    ''' against it to spot real tab changes and restores it when leaving is refused. It is reset to
    ''' 0 on load, on a DataContext change and in Initialize.
    ''' </summary>
    Private _previousTabIndex As Integer = 0
    ''' <summary>
    ''' View model for the time zone shown in the detail tabs, replaced by a new instance on every
    ''' DataContext change. Its TimeZoneSettingsBySite being Nothing means no time zone is open,
    ''' which several handlers test before acting.
    ''' </summary>
    Private _tzvm As TimeZoneViewModel
    ''' <summary>
    ''' Popup holding the schedule-type list item just clicked. Both PreviewMouseDown handlers set
    ''' it right before ClosePopup reads it.
    ''' </summary>
    Private clickSenderPopup As System.Windows.Controls.Primitives.Popup

#Region "DisplayEvents"
    ''' <summary>
    ''' Raised whenever the search tab becomes the shown tab: on load, in Initialize, and on an
    ''' accepted switch to index 0.
    ''' </summary>
    Public Event SearchDisplayed()
    ''' <summary>
    ''' Raised when a tab after index 0 is accepted as the new selection.
    ''' </summary>
    Public Event DetailsDisplayed()
#End Region

    ''' <summary>
    ''' Refreshes the current site's time zones with Refresh(False), then detaches this page's
    ''' collection-changed handler from that site before passing the event to the page manager. The
    ''' DataContext handler attaches a handler to whichever site becomes current.
    ''' </summary>
    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        ' Ignores selection events raised before the control has loaded.
        If Not Me.IsLoaded Then Return

        If Not DataContext Is Nothing AndAlso TypeOf DataContext Is SiteViewModel AndAlso Not DirectCast(DataContext, SiteViewModel).Site Is Nothing Then
            If Not DirectCast(DataContext, SiteViewModel).Site.TimeZones Is Nothing Then
                DirectCast(DataContext, SiteViewModel).Site.TimeZones.Refresh(False)
                RemoveHandler DirectCast(DataContext, SiteViewModel).Site.TimeZones.CollectionChanged, AddressOf TimeZonesCollectionChanged
            End If
        End If
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Builds a new query and view over the site's time zones on every read. It leaves out the
    ''' built-in AllDay, NotApplicable and Always zones and sorts by time zone name. It returns
    ''' Nothing when DataContext is not a SiteViewModel with a site. Bindings see a new result only
    ''' when PropertyChanged is raised for this property.
    ''' </summary>
    Public ReadOnly Property UserDefinedTimeZones As ICollectionView
        Get
            If Not DataContext Is Nothing AndAlso TypeOf DataContext Is SiteViewModel AndAlso Not DirectCast(DataContext, SiteViewModel).Site Is Nothing Then
                Dim theSite As Site = DirectCast(DataContext, SiteViewModel).Site
                Dim t = From tzSetting As TimeZoneSettingsBySite In theSite.TimeZones Where tzSetting.TimeZone <> TimeZone.AllDay AndAlso tzSetting.TimeZone <> TimeZone.NotApplicable AndAlso tzSetting.TimeZone <> TimeZone.Always Select tzSetting Order By tzSetting.TimeZone.Name

                Dim vw = CollectionViewSource.GetDefaultView(t)
                ' The view gets its own SortDescription on the TimeZone.Name property path, on top
                ' of the query's Order By.
                vw.SortDescriptions.Add(New SortDescription("TimeZone.Name", ListSortDirection.Ascending))

                Return vw
            Else
                Return Nothing
            End If
        End Get
    End Property

    ''' <summary>
    ''' One args instance shared by every PropertyChanged raise for UserDefinedTimeZones, so
    ''' notifications don't allocate.
    ''' </summary>
    Private Shared ReadOnly UserDefinedTimeZonesPropertyChangedEventArgs As New PropertyChangedEventArgs("UserDefinedTimeZones")
#End Region

#Region "EventHandlers"
    ''' <summary>
    ''' In case the site being viewed is modified, if the current time zone was deleted, close it
    ''' </summary>
    Private Sub TimeZonesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Only Remove actions are inspected. If a removed setting carries the edited time zone's
        ' ID, the detail view model is cleared, so the page stops editing an item that has left
        ' the site.
        If _tzvm IsNot Nothing AndAlso _tzvm.TimeZoneSettingsBySite IsNot Nothing Then
            If e.Action = NotifyCollectionChangedAction.Remove Then
                For Each tz As TimeZoneSettingsBySite In e.OldItems
                    ' Matching is by TimeZone.ID rather than by reference, so a removed instance
                    ' that is a different object but has the same ID still closes the editor.
                    If Equals(_tzvm.TimeZoneSettingsBySite.TimeZone.ID, tz.TimeZone.ID) Then
                        _tzvm.TimeZoneSettingsBySite = Nothing
                        Exit For
                    End If
                Next
            End If
        End If
        ' Raised for every action, including adds and resets, so UserDefinedTimeZones is rebuilt
        ' after any change to the collection.
        RaiseEvent PropertyChanged(Me, UserDefinedTimeZonesPropertyChangedEventArgs)
    End Sub
    

    ''' <summary>
    ''' Resets the page to the search tab with nothing selected and re-reads the permission
    ''' bindings. It also hooks NavigationService.Navigating so ConfirmExit can veto leaving; that
    ''' handler unhooks itself once leaving is allowed, so each load adds it afresh.
    ''' </summary>
    Private Sub TimeZoneSetup_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        _previousTabIndex = 0
        MainTabControl.SelectedIndex = 0
        TimeZoneSelector.SelectedIndex = -1
        RaiseEvent SearchDisplayed()
        AddHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating

        If Not DataContext Is Nothing AndAlso TypeOf DataContext Is SiteViewModel AndAlso Not DirectCast(DataContext, SiteViewModel).Site Is Nothing AndAlso Not DirectCast(DataContext, SiteViewModel).Site.TimeZones Is Nothing Then
            DirectCast(DataContext, SiteViewModel).Site.TimeZones.Refresh(False)  'update TimeZones in case any time zones were updated
        End If
        AddTimeZone.Focus()
    End Sub

    ''' <summary>
    ''' Updates the bindings that bind to the current user permissions
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ' UpdateTarget re-reads each binding source so visibility and enabled state match the
        ' current user's permissions at load time. Only DeleteColumn's binding expression is
        ' checked for Nothing before use.
        AddTimeZone.GetBindingExpression(VisibilityProperty).UpdateTarget()
        If Not DeleteColumn.GetBindingExpression(ContentElement.IsEnabledProperty) Is Nothing Then
            DeleteColumn.GetBindingExpression(ContentElement.IsEnabledProperty).UpdateTarget()
        End If
        TZCalendar.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        FPIDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub


    ''' <summary>
    ''' Handles only events whose OriginalSource is the tab control itself, because SelectionChanged
    ''' bubbles up from nested selectors such as TimeZoneSelector. A change is accepted only when
    ''' the database is reachable and, when leaving a detail tab (index &gt; 0), ConfirmExit agrees.
    ''' Example: on tab 1 with unsaved edits, clicking tab 0 and choosing Cancel makes ConfirmExit
    ''' return False, so SelectedIndex goes back to 1.
    ''' </summary>
    Private Sub MainTabControl_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Equals(e.OriginalSource, MainTabControl) Then
            If Not _previousTabIndex = MainTabControl.SelectedIndex Then
                If DatabaseState.CanConnect AndAlso Not (_previousTabIndex > 0 AndAlso Me.ConfirmExit() = False) Then
                    _previousTabIndex = MainTabControl.SelectedIndex
                    If MainTabControl.SelectedIndex <= 0 Then
                        RaiseEvent SearchDisplayed()
                    Else
                        RaiseEvent DetailsDisplayed()
                    End If
                Else
                    ' Restoring the index raises SelectionChanged again. It now equals
                    ' _previousTabIndex, so that nested call only marks the event handled.
                    MainTabControl.SelectedIndex = _previousTabIndex
                End If
            End If
            ' Marking the event handled stops it from bubbling to outer selection handlers.
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Handles only the selector's own event. Picking a different item while another time zone is
    ''' open runs ConfirmExit; if the database is unreachable or ConfirmExit returns False, the old
    ''' item is selected again. Otherwise the detail controls are pointed at the new setting.
    ''' Clearing the selection empties the detail context.
    ''' </summary>
    Private Sub TimeZoneSelector_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If Not Me.IsLoaded Then Return

        If Equals(e.OriginalSource, TimeZoneSelector) Then
            If TimeZoneSelector.SelectedItem IsNot Nothing Then
                'Just because the selected item has changed, does not mean the IsValid property in the calendar control has changed
                'Therefor we must mess with the item that is selected temporarily to open the dialog that deals with validation
                If _tzvm.TimeZoneSettingsBySite IsNot Nothing AndAlso _tzvm.TimeZoneSettingsBySite <> CType(TimeZoneSelector.SelectedItem, TimeZoneSettingsBySite) AndAlso (DatabaseState.CanConnect = False OrElse Me.ConfirmExit() = False) Then
                    'See notes above. We need to trick the setup to open the validation dialog. So we change the selected item temporarily.
                    TimeZoneSelector.SelectedItem = _tzvm.TimeZoneSettingsBySite
                Else
                    ' RemoveListener receives the zone _tzvm held before the new setting is
                    ' assigned. When the branch above restores the old item, this handler runs
                    ' again; the restored item equals the edited one, so that pass comes here and
                    ' binds the same setting again.
                    SetupDefaultOffTimes.RemoveListener(_tzvm.TimeZone)
                    _tzvm.TimeZoneSettingsBySite = CType(TimeZoneSelector.SelectedItem, TimeZoneSettingsBySite)
                    TimeZoneDetails.DataContext = _tzvm
                    FPIDetails.TimeZone = _tzvm.TimeZone
                End If
            Else
                ' With nothing selected, the listener is removed and _tzvm.TimeZone and both
                ' detail contexts are cleared.
                SetupDefaultOffTimes.RemoveListener(_tzvm.TimeZone)
                _tzvm.TimeZone = Nothing
                FPIDetails.TimeZone = Nothing
                TimeZoneDetails.DataContext = Nothing
            End If
            ' Tab visibility and enabled bindings are re-read by hand after every selection
            ' change, each guarded against a missing binding expression.
            If DefaultOffTab.GetBindingExpression(VisibilityProperty) IsNot Nothing Then DefaultOffTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
            If FPIDetailsTab.GetBindingExpression(VisibilityProperty) IsNot Nothing Then FPIDetailsTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
            If TZCalendar.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then TZCalendar.GetBindingExpression(IsEnabledProperty).UpdateTarget()
            If FPIDetails.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then FPIDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()
            e.Handled = True
        End If
    End Sub

    ''' <summary>
    ''' Does nothing but show a message when the database is unreachable. Otherwise it creates a
    ''' setting of ScheduleType in the site's TimeZones, selects it, and switches to the detail tab
    ''' (index 1). Selecting it lets TimeZoneSelector_SelectionChanged bind it into _tzvm. Security,
    ''' lost-connection and out-of-range exceptions become message boxes; other exceptions propagate
    ''' to the caller.
    ''' </summary>
    Private Sub AddTimeZoneToSite(ScheduleType As Enums.ScheduleTypes)

        If DatabaseState.CanConnect = False Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        'Creates a new time zone of the specified type on the site, selects it, and opens the detail tab
        Try
            Dim theSite As Site = DirectCast(DataContext, SiteViewModel).Site
            If theSite.TimeZones IsNot Nothing Then
                ' Selecting the created item runs the selector handler, so if another time zone is
                ' open with unsaved edits, ConfirmExit prompts there before the new item is bound.
                TimeZoneSelector.SelectedItem = theSite.TimeZones.Create(ScheduleType)
                MainTabControl.SelectedIndex = 1
            Else
                Dim ErrorMessage = LocalizationExtension.GetResource("AddError", Nothing).ToString()
                MessageBox.Show(ErrorMessage, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        Catch e As SecurityException
            Dim Message As String
            Dim Title As String
            Title = LocalizationExtension.GetResource("TimeZone", Nothing).ToString()
            ' The localized time zone title is formatted into the NoPermissionToAdd resource to
            ' name what could not be added.
            Message = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing).ToString(), Title)
            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ArgumentOutOfRangeException
            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Adds using the schedule type held in AddTimeZone.DataContext, which
    ''' OtherScheduleTypes_PreviewMouseDown overwrites with the clicked list entry. The exact-type
    ''' test (GetType Is) accepts only SiteViewModel itself, not derived types.
    ''' </summary>
    Private Sub AddTimeZone_Click(sender As Object, e As RoutedEventArgs)
        If Not DataContext Is Nothing AndAlso DataContext.GetType Is GetType(SiteViewModel) Then
            AddTimeZoneToSite(CType(AddTimeZone.DataContext, Enums.ScheduleTypes))
        End If
    End Sub

    Private Sub OtherScheduleTypes_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Handles a click on a schedule-type entry inside a popup. Order matters:
        ' AddTimeZone.DataContext must hold the clicked ListBoxItem's schedule type before
        ' AddTimeZone_Click reads it, and clickSenderPopup must be set before ClosePopup uses it.
        AddTimeZone.DataContext = DirectCast(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext
        clickSenderPopup = DirectCast(sender, FrameworkElement).ParentOfType(Of System.Windows.Controls.Primitives.Popup)()
        ClosePopup()
        AddTimeZone_Click(sender, e)
    End Sub

    ''' <summary>
    ''' Adds a time zone from the details menu, depending on if we are currently editing a time zone
    ''' </summary>
    Private Sub AddTZ_Click(sender As Object, e As RoutedEventArgs)
        ' There are three cases. With no time zone open, it adds directly. With an open one that
        ' changed (setting modified or new, or its TimeZone modified), it adds only when the
        ' database is reachable and ConfirmExit succeeds. With an unchanged open one, it adds
        ' directly. When _tzvm is Nothing, nothing happens.
        If Not DataContext Is Nothing AndAlso DataContext.GetType Is GetType(SiteViewModel) AndAlso Not _tzvm Is Nothing AndAlso _tzvm.TimeZoneSettingsBySite Is Nothing Then
            'If there is no tz selected, just behave as if the button was on the main page
            AddTimeZoneToSite(CType(AddTZ.DataContext, Enums.ScheduleTypes))
        ElseIf Not _tzvm Is Nothing AndAlso Not _tzvm.TimeZoneSettingsBySite Is Nothing Then
            If _tzvm.TimeZoneSettingsBySite.WasModified OrElse _tzvm.TimeZoneSettingsBySite.IsNew OrElse _tzvm.TimeZoneSettingsBySite.TimeZone.WasModified Then
                ' ConfirmExit settles the open time zone (save or reject) before the new one is
                ' created and selected.
                If DatabaseState.CanConnect AndAlso Me.ConfirmExit() Then AddTimeZoneToSite(CType(AddTZ.DataContext, Enums.ScheduleTypes))
            Else
                AddTimeZoneToSite(CType(AddTZ.DataContext, Enums.ScheduleTypes))
            End If
        End If
    End Sub

    Private Sub OtherScheduleTypesDetails_PreviewMouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Same flow as OtherScheduleTypes_PreviewMouseDown, but for the add menu on the details
        ' tab; the chosen type goes into AddTZ.DataContext.
        AddTZ.DataContext = DirectCast(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext
        clickSenderPopup = DirectCast(sender, FrameworkElement).ParentOfType(Of System.Windows.Controls.Primitives.Popup)()
        ClosePopup()
        AddTZ_Click(sender, e)
    End Sub

    Private Sub ClosePopup()
        ' When called off the popup's dispatcher thread, it re-invokes itself synchronously
        ' through that dispatcher, where CheckAccess then succeeds and the popup is closed.
        If clickSenderPopup.Dispatcher.CheckAccess() Then
            clickSenderPopup.IsOpen = False
        Else
            clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), System.Windows.Threading.DispatcherPriority.Normal, New Object() {})
        End If
    End Sub

    ''' <summary>
    ''' Delegate type used to marshal ClosePopup onto the popup's dispatcher.
    ''' </summary>
    Private Delegate Sub ClosePopupDelegate()

    ''' <summary>
    ''' Each new DataContext gets a fresh TimeZoneViewModel, a cleared selection, a rebuilt
    ''' UserDefinedTimeZones list and the search tab. The handler subscribes to the new site's
    ''' TimeZones changes; unsubscribing from a site happens in SitesListing_SelectionChanged,
    ''' Initialize and NavigationService_Navigating.
    ''' </summary>
    Private Sub TimeZoneSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        _tzvm = New TimeZoneViewModel
        ' When the control is loaded, clearing the selection runs the selector handler, which
        ' clears the new _tzvm's TimeZone and the detail contexts.
        TimeZoneSelector.SelectedItem = Nothing
        RaiseEvent PropertyChanged(Me, UserDefinedTimeZonesPropertyChangedEventArgs)
        If Not DataContext Is Nothing AndAlso TypeOf DataContext Is SiteViewModel AndAlso Not DirectCast(DataContext, SiteViewModel).Site Is Nothing Then
            If Not DirectCast(DataContext, SiteViewModel).Site.TimeZones Is Nothing Then
                AddHandler DirectCast(DataContext, SiteViewModel).Site.TimeZones.CollectionChanged, AddressOf TimeZonesCollectionChanged 'keeps track of changes - if a TZ gets deleted while we're editing it, we need to close the TZ, since it is inactive
            End If
        End If
        _previousTabIndex = 0
        MainTabControl.SelectedIndex = 0
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Returns True when the open time zone was saved, or when it turned out to be deleted
    ''' elsewhere (after refreshing both lists). It returns False when the database is unreachable,
    ''' nothing is open, the setting has no TimeZone, validation fails, or saving throws. Validation
    ''' runs in order (UI validation of TZDetails, then the setting, then its TimeZone) and stops at
    ''' the first failure, so later validators add no errors.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Dim result As Boolean = False
        Dim errors As New List(Of String)
        Dim ValErrors As New List(Of ValvivioValidationError)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
            Return result
        End If

        If _tzvm IsNot Nothing AndAlso _tzvm.TimeZoneSettingsBySite IsNot Nothing Then
            If _tzvm.TimeZoneSettingsBySite.WasDeleted Then
                MessageBox.Show(LocalizationExtension.GetResource("TimeZoneWasDeleted", Nothing).ToString(), Me.Title, MessageBoxButton.OK, MessageBoxImage.Warning)
                ApplicationSettings.TimeZones.Refresh(False)
                DirectCast(DataContext, SiteViewModel).Site.TimeZones.Refresh(False)
                ' A setting deleted elsewhere is reported as a warning and counted as handled, so
                ' ConfirmExit's Yes path lets the user move on.
                Return True
            End If
            If _tzvm.TimeZoneSettingsBySite.TimeZone IsNot Nothing Then
                If ValidationHelper.IsValid(TZDetails, errors) AndAlso _tzvm.TimeZoneSettingsBySite.Validate(ValErrors) AndAlso _tzvm.TimeZoneSettingsBySite.TimeZone.Validate(ValErrors) Then
                    Try
                        ' Saves through the parent site's whole TimeZones collection, not just the
                        ' open setting.
                        CType(_tzvm.TimeZoneSettingsBySite.Parent, Site).TimeZones.Save()
                        result = True
                        RaiseEvent PropertyChanged(Me, UserDefinedTimeZonesPropertyChangedEventArgs)
                        ' After a successful save, the TimeZonesCVS view from ScheduleContainer's
                        ' resources is refreshed so its filtering and sorting see the saved
                        ' values, and the enabled bindings are re-read.
                        Dim TimeZonesView = CType(ScheduleContainer.TryFindResource("TimeZonesCVS"), CollectionViewSource)
                        If TimeZonesView IsNot Nothing Then TimeZonesView.View.Refresh()
                        If TZCalendar.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then TZCalendar.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                        If FPIDetails.GetBindingExpression(IsEnabledProperty) IsNot Nothing Then FPIDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                    Catch ex As SecurityException
                        Dim sTitle As String = LocalizationExtension.GetResource("TimeZone", Nothing).ToString()
                        Dim sMessage As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing).ToString(), sTitle)
                        MessageBox.Show(sMessage, sTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As ValvivioDatabaseConnectionLostException
                        MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As InvalidOperationException
                        MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As ArgumentOutOfRangeException
                        MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As ValidationException
                        MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As ValvivioConcurrencyException
                        MessageBox.Show(String.Format(LocalizationExtension.GetResource("ScheduleHasBeenChanged", Nothing).ToString()), LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                        ' After the concurrency message, the site's time zones are refreshed with
                        ' Refresh(False) and the result stays False.
                        CType(_tzvm.TimeZoneSettingsBySite.Parent, Site).TimeZones.Refresh(False)
                    Catch ex As Exception
                        ' Any other exception is logged with its text and stack trace and shown as
                        ' a generic save error; the result stays False.
                        Dim ErrorMessage As String = LocalizationExtension.GetResource("SaveError", Nothing).ToString()
                        ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
                        MessageBox.Show(ErrorMessage, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                Else
                    ' Merges both error sources into one box. Each model error is formatted as
                    ' "InstanceName: ErrorMessage" and added only if that text is not already
                    ' listed. Example: the UI error "Name is required" plus two identical model
                    ' errors "Mon: Start after end" give a two-line message.
                    For Each er In ValErrors
                        Dim errMessage As String = $"{er.InstanceName}: {er.ErrorMessage}"
                        If Not errors.Contains(errMessage) Then errors.Add(errMessage)
                    Next
                    Dim message As New System.Text.StringBuilder
                    For Each line In errors
                        message.AppendLine(line)
                    Next
                    MessageBox.Show(message.ToString, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Returns True when leaving is fine: nothing is open, the open setting has no TimeZone or is
    ''' no longer in its site's collection, or it has no changes and the calendar reports valid UI.
    ''' Otherwise it asks Yes/No/Cancel. Yes returns Save's result; No rejects the site's pending
    ''' time zone changes and returns True; Cancel, or closing the box, returns False.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
#Region "Save notice"

        Dim result As Boolean = True
        If _tzvm IsNot Nothing AndAlso _tzvm.TimeZoneSettingsBySite IsNot Nothing Then
            Dim TimeZoneSettings As TimeZoneSettingsBySite = _tzvm.TimeZoneSettingsBySite
            ' The Contains check skips the prompt for a setting already removed from the site's
            ' collection.
            If Not TimeZoneSettings.TimeZone Is Nothing AndAlso DirectCast(TimeZoneSettings.Parent, Site).TimeZones.Contains(TimeZoneSettings) Then
                ' An invalid calendar state (UIIsValid false) triggers the prompt even when the
                ' model reports no changes.
                If TimeZoneSettings.WasModified OrElse TimeZoneSettings.IsNew OrElse TimeZoneSettings.TimeZone.WasModified OrElse Not CBool(TZCalendar.UIIsValid) Then
                    Dim Title = LocalizationExtension.GetResource("ConfirmExit", Nothing).ToString()
                    Dim Message = LocalizationExtension.GetResource("SaveChangesQuestion", Nothing).ToString()
                    Dim answer = MessageBox.Show(Message, Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                    Select Case answer
                        Case MessageBoxResult.Yes
                            ' Using disposes the WaitCursor when Save returns or throws.
                            Using New WaitCursor
                                result = Save()
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                ' RejectChanges is called on the site's TimeZones collection, not
                                ' on the single setting being edited.
                                DirectCast(TimeZoneSettings.Parent, Site).TimeZones.RejectChanges()
                            End Using
                        Case Else
                            result = False
                    End Select
                End If
            End If
        End If

#End Region

        Return result
    End Function

    ''' <summary>
    ''' Deletes the setting bound to the clicked button after checks in this order: database
    ''' reachable, current principal in role "Delete-TimeZones", button has a context, setting not
    ''' already deleted elsewhere, and for the EPlex type no references. The final confirmation
    ''' defaults to No.
    ''' </summary>
    Private Sub DeleteTimeZone_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Dim Title As String = LocalizationExtension.GetResource("TimeZone", Nothing).ToString()
        ' Permission is checked here against Thread.CurrentPrincipal roles, while add and save
        ' rely on a SecurityException thrown during the data call.
        If Not System.Threading.Thread.CurrentPrincipal.IsInRole("Delete-TimeZones") Then
            Dim Message = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing).ToString(), Title)
            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        If DirectCast(sender, Button).DataContext Is Nothing Then Return
        Dim tzSetting As TimeZoneSettingsBySite = DirectCast(DirectCast(sender, Button).DataContext, TimeZoneSettingsBySite)
        If tzSetting Is Nothing Then Return

        ' Default confirmation text, replaced below by a longer message when the time zone has
        ' references.
        Dim msg As String = String.Format(LocalizationExtension.GetResource("ConfirmTimeZoneDeletion", Nothing).ToString(), DirectCast(sender, Button).DataContext)

        If tzSetting.WasDeleted Then
            MessageBox.Show(LocalizationExtension.GetResource("TimeZoneWasDeleted", Nothing).ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Warning)
            ApplicationSettings.TimeZones.Refresh(False)
            DirectCast(DataContext, SiteViewModel).Site.TimeZones.Refresh(False)
            Return
        End If
        ' An EPlex time zone with any reference cannot be deleted at all. Other types with
        ' references can still be deleted after the fuller warning below.
        If tzSetting.TimeZone.Type = Enums.ScheduleTypes.EPlex Then
            If tzSetting.TimeZone.References.Count > 0 Then
                MessageBox.Show(Utils.GetDataValidationResource("EPlexScheduleAssigned"), Title, MessageBoxButton.OK, MessageBoxImage.Information)
                Return
            End If
        End If

        Dim timezoneReferences As ObservableCollection(Of String) = tzSetting.TimeZone.References
        Dim sb As New System.Text.StringBuilder
        ' Builds a message with one " - " line per reference, a blank line, the type-specific
        ' warning (BestSuits has its own resource), another blank line and the confirmation
        ' question. Example: references "Door A" and "Door B" give two bullet lines ahead of the
        ' warning.
        If Not timezoneReferences Is Nothing AndAlso timezoneReferences.Count > 0 Then
            sb.AppendLine(LocalizationExtension.GetResource("TimeZoneAssignedTo", Nothing).ToString())
            For Each reference In timezoneReferences
                sb.Append(" - ")
                sb.Append(reference)
                sb.Append(Environment.NewLine)
            Next
            sb.Append(Environment.NewLine)
            Dim ResourceString = "DeleteTimeZoneWarning"
            If tzSetting.TimeZone.Type = Enums.ScheduleTypes.BestSuits Then ResourceString = "DeleteBestTimeZoneWarning"
            sb.AppendLine(LocalizationExtension.GetResource(ResourceString, Nothing).ToString())
            sb.Append(Environment.NewLine)
            sb.AppendLine(String.Format(LocalizationExtension.GetResource("ConfirmTimeZoneDeletion", Nothing).ToString(), DirectCast(sender, Button).DataContext))
            msg = sb.ToString()
        End If

        Try
            If MessageBox.Show(msg, Title, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No) = MessageBoxResult.Yes Then
                Try
                    CType(tzSetting.Parent, Site).TimeZones.Delete(tzSetting)
                    ' When the deleted setting's ID matches the one being edited, the editor and
                    ' the selector are cleared so the detail tabs stop showing it.
                    If _tzvm IsNot Nothing AndAlso _tzvm.TimeZoneSettingsBySite IsNot Nothing AndAlso Equals(_tzvm.TimeZoneSettingsBySite.ID, tzSetting.ID) Then
                        _tzvm.TimeZoneSettingsBySite = Nothing
                        TimeZoneSelector.SelectedItem = Nothing
                    End If
                Catch ex As ValvivioConcurrencyException
                    Title = LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing).ToString()
                    msg = String.Format(LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing).ToString())
                    ' The concurrency prompt is Yes/No: No refreshes the site's time zones with
                    ' Refresh(False), Yes with Refresh(True).
                    If MessageBox.Show(msg, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                        CType(tzSetting.Parent, Site).TimeZones.Refresh(False)
                    Else
                        CType(tzSetting.Parent, Site).TimeZones.Refresh(True)
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    ' Any other failure from Delete is logged with its stack trace and shown under
                    ' the TimeZone title, or under the concurrency title if that was set in an
                    ' earlier catch.
                    msg = LocalizationExtension.GetResource("DeleteError", Nothing).ToString()
                    ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
                    MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        Catch ex As InvalidOperationException
            ' The inner catch-all takes exceptions from Delete itself. This outer handler covers
            ' an InvalidOperationException from the confirmation box or from calls made inside the
            ' inner catch blocks.
            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#Region "Clone"
    ''' <summary>
    ''' Style dictionary for the clone dialog. It is loaded from its pack URI on the first clone and
    ''' reused afterwards.
    ''' </summary>
    Private stylesDictionary As New ResourceDictionary
    ''' <summary>
    ''' Prompts the user to select how many sites they would like to clone the time zone into
    ''' </summary>
    Private Sub CloneTimeZone_Click(sender As Object, e As RoutedEventArgs)
        ' Runs ConfirmExit first so pending edits are settled before cloning. The source setting
        ' comes from the sender's DataContext, either a TimeZoneSettingsBySite or a
        ' TimeZoneViewModel. Each chosen site is cloned into and then saved in turn; the first
        ' failure in either step shows its message and ends the loop, and a summary follows.
        If ConfirmExit() Then
            If Not DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                Return
            End If

            Dim theSiteToClone As TimeZoneSettingsBySite = Nothing
            If TypeOf DirectCast(sender, FrameworkElement).DataContext Is TimeZoneSettingsBySite Then
                theSiteToClone = TryCast(DirectCast(sender, FrameworkElement).DataContext, TimeZoneSettingsBySite)
            ElseIf TypeOf DirectCast(sender, FrameworkElement).DataContext Is TimeZoneViewModel Then
                theSiteToClone = TryCast(DirectCast(sender, FrameworkElement).DataContext, TimeZoneViewModel).TimeZoneSettingsBySite
            End If
            Dim theSite = DirectCast(DataContext, SiteViewModel).Site

            If Not theSite Is Nothing AndAlso Not theSiteToClone Is Nothing Then

                'Open the choose sites popup
                Dim sitePopup As New ValvivioDialogWindow()
                If stylesDictionary.Source Is Nothing Then
                    stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                End If

                Dim SiteVm As New SiteSelectionViewModel()
                sitePopup.DataContext = SiteVm
                sitePopup.Title = LocalizationExtension.GetResource("Clone", Nothing).ToString()
                sitePopup.Style = DirectCast(stylesDictionary("cloneScheduleSiteSelectStyle"), Style)
                HelpProvider.Help.SetKeyword(sitePopup, "/Time_Zone_&_Holiday_Management_/Time_Zones_Holidays/Time_Zones_&_Holiday_Hours.htm")
                sitePopup.SizeToContent = SizeToContent.WidthAndHeight
                sitePopup.ShowDialog()

                'Do the cloning
                If Not SiteVm.WasCancelled AndAlso Not SiteVm.SelectedSites Is Nothing AndAlso SiteVm.SelectedSites.Count > 0 Then
                    Dim SuccessCollection As New List(Of Site)
                    Dim CurrentSite As Site = Nothing
                    Dim NewTimeZone As TimeZoneSettingsBySite = Nothing
                    For Each CurrentSite In SiteVm.SelectedSites
                        Try
                            If Not theSiteToClone Is Nothing Then
                                If Not CurrentSite.TimeZones Is Nothing Then
                                    ' The clone keeps the source's name. For AllDay schedules, the
                                    ' source's GlobalMessage is then copied onto the clone.
                                    NewTimeZone = CurrentSite.TimeZones.Clone(theSiteToClone, theSiteToClone.TimeZone.Name)

                                    If NewTimeZone.TimeZone.Type = Enums.ScheduleTypes.AllDay Then
                                        NewTimeZone.TimeZone.GlobalMessage = theSiteToClone.TimeZone.GlobalMessage
                                    End If
                                Else
                                    Dim ErrorMessage = LocalizationExtension.GetResource("AddError", Nothing).ToString()
                                    MessageBox.Show(ErrorMessage, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                            End If
                        Catch ex As SecurityException
                            Dim Title As String = LocalizationExtension.GetResource("TimeZone", Nothing).ToString()
                            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing).ToString(), Title)
                            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As ArgumentOutOfRangeException
                            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        End Try

                        'Set everything up, now to save
                        Try
                            ' Each site is saved right after its clone, so sites handled before a
                            ' failure keep their clones. Example: with three sites chosen and a
                            ' concurrency exception on the second save, the loop exits and the
                            ' summary reports 1 of 3.
                            CurrentSite.TimeZones.Save()
                            SuccessCollection.Add(CurrentSite)
                        Catch ex As SecurityException
                            Dim Title As String = LocalizationExtension.GetResource("TimeZone", Nothing).ToString()
                            Dim Message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing).ToString(), Title)
                            MessageBox.Show(Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As ValvivioDatabaseConnectionLostException
                            MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail", Nothing).ToString(), LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As InvalidOperationException
                            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As ValidationException
                            MessageBox.Show(ex.Message, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        Catch ex As ValvivioConcurrencyException
                            MessageBox.Show(String.Format(LocalizationExtension.GetResource("ScheduleHasBeenChanged", Nothing).ToString()), LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            ' On a concurrency conflict, only the failing site's time zones are
                            ' refreshed before the loop stops.
                            CurrentSite.TimeZones.Refresh(False)
                            Exit For
                        Catch ex As Exception
                            Dim ErrorMessage As String = LocalizationExtension.GetResource("SaveError", Nothing).ToString()
                            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
                            MessageBox.Show(ErrorMessage, LocalizationExtension.GetResource("TimeZone", Nothing).ToString(), MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit For
                        End Try
                    Next

                    ' The summary is formatted with the number of sites saved and the number of
                    ' sites selected.
                    MessageBox.Show(String.Format(LocalizationExtension.GetResource("ScheduleClonedInSitesSummary", Nothing).ToString(), SuccessCollection.Count, SiteVm.SelectedSites.Count))
                End If
            End If
        End If

    End Sub
#End Region


    ''' <summary>
    ''' Refreshes the time zone list, to revert any changes made since the last call to Save
    ''' </summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        ' Both the application-wide list and the current site's list are refreshed with
        ' Refresh(True).
        ApplicationSettings.TimeZones.Refresh(True)
        DirectCast(DataContext, SiteViewModel).Site.TimeZones.Refresh(True)
    End Sub

    Private Sub AllTimeZonesGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Opens the double-clicked row's setting in the detail tab. Clearing the selection first
        ' means that reselecting the row that was already selected still raises SelectionChanged,
        ' so the details are bound again.
        Dim TimeZone As TimeZoneSettingsBySite = TryCast(TryCast(e.OriginalSource, FrameworkElement).DataContext, TimeZoneSettingsBySite)
        TimeZoneSelector.SelectedItem = Nothing
        If TimeZone IsNot Nothing Then
            TimeZoneSelector.SelectedItem = TimeZone
            MainTabControl.SelectedIndex = 1
        End If
    End Sub

#End Region

#Region "Interface"
    ''' <summary>
    ''' Page manager owned by this control. SitesListing_SelectionChanged forwards site-list
    ''' selection events to it.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}
    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Friend Sub Initialize(site As Site)
        ' Assigning a new SiteViewModel raises DataContextChanged, so the DataContext handler has
        ' already reset _tzvm and subscribed by the next line.
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
        If Not DataContext Is Nothing AndAlso TypeOf DataContext Is SiteViewModel AndAlso Not DirectCast(DataContext, SiteViewModel).Site Is Nothing AndAlso Not DirectCast(DataContext, SiteViewModel).Site.TimeZones Is Nothing Then
            ' The DataContext handler above has just subscribed, so removing first keeps exactly
            ' one collection-changed subscription for this site.
            RemoveHandler DirectCast(DataContext, SiteViewModel).Site.TimeZones.CollectionChanged, AddressOf TimeZonesCollectionChanged
            AddHandler DirectCast(DataContext, SiteViewModel).Site.TimeZones.CollectionChanged, AddressOf TimeZonesCollectionChanged 'keeps track of changes - if a TZ gets deleted while we're editing it, we need to close the TZ, since it is inactive
        End If
        _previousTabIndex = 0
        RaiseEvent SearchDisplayed()
    End Sub

    Private Sub IAuroraSetupControl_Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        ' Interface entry point; it forwards to the Friend Initialize.
        Initialize(site)
    End Sub


#End Region

#Region "Custom Tab Header Solution"

#Region "Property Changed"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Only user defined time zones are accepted in the time zone selector
    ''' </summary>
    Private Sub CollectionViewSource_Filter(sender As System.Object, e As System.Windows.Data.FilterEventArgs)

        Dim tz As TimeZoneSettingsBySite = TryCast(e.Item, TimeZoneSettingsBySite)
        ' Rejects items that are not settings, settings without a TimeZone, and the three built-in
        ' zones; every other setting is accepted.
        If tz IsNot Nothing AndAlso tz.TimeZone IsNot Nothing AndAlso Not Equals(tz.TimeZone, TimeZone.NotApplicable) AndAlso Not Equals(tz.TimeZone, TimeZone.AllDay) AndAlso Not Equals(tz.TimeZone, TimeZone.Always) Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
#End Region

#Region "Nested Header Support"

    Private Sub ScheduleTypesViewSource_Filter(sender As System.Object, e As System.Windows.Data.FilterEventArgs)
        ' The item is cast through System.Enum to the schedule type. EPlex is hidden only when app
        ' settings exist and EPlexVisible is False; every other type is shown, and so is EPlex
        ' when settings are missing.
        Dim TimeZoneType As Enums.ScheduleTypes = CType((TryCast(e.Item, System.Enum)), Enums.ScheduleTypes)
        If TimeZoneType = Enums.ScheduleTypes.EPlex AndAlso ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.EPlexVisible = False Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

    Private Sub MainTabControl_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles MainTabControl.Loaded
        ' Refreshing ScheduleTypesCVS when the tab control loads runs
        ' ScheduleTypesViewSource_Filter again, so the current EPlexVisible setting applies.
        Dim ScheduleTypesView = CType(DirectCast(sender, FrameworkElement).FindResource("ScheduleTypesCVS"), CollectionViewSource)
        ScheduleTypesView.View.Refresh()
    End Sub

#End Region

#End Region

#Region "Navigation"
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Allows navigation only when the database is reachable and ConfirmExit agrees. It then
        ' unhooks this handler (Loaded adds it again next time) and the collection-changed
        ' handler, and removes the SetupDefaultOffTimes listener for the open zone.
        If DatabaseState.CanConnect AndAlso Me.ConfirmExit Then
            RemoveHandler NavigationService.Navigating, AddressOf Me.NavigationService_Navigating
            If Not Me.DataContext Is Nothing AndAlso TypeOf Me.DataContext Is SiteViewModel AndAlso Not DirectCast(Me.DataContext, SiteViewModel).Site Is Nothing Then
                If Not DirectCast(Me.DataContext, SiteViewModel).Site.TimeZones Is Nothing Then
                    RemoveHandler DirectCast(Me.DataContext, SiteViewModel).Site.TimeZones.CollectionChanged, AddressOf TimeZonesCollectionChanged
                End If
            End If
            If Not _tzvm.TimeZone Is Nothing Then
                SetupDefaultOffTimes.RemoveListener(_tzvm.TimeZone)
                _tzvm.TimeZone = Nothing
            End If
        Else
            ' Cancelling keeps the user on the page with edits intact when the database is
            ' unreachable or ConfirmExit returns False (Cancel, or a failed save).
            e.Cancel = True
        End If
    End Sub
#End Region

End Class
