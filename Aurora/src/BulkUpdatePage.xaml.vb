' Provides a WPF page that finds people through a shared search-criteria resource and applies one
' bulk action to the rows selected in the grid. The actions are activate, deactivate, delete, edit
' or clear optional fields, and add to or remove from a site. In automatic mode each property
' change on the criteria restarts a 400 ms one-shot timer, and when it fires the search is sent
' back to the dispatcher; in manual mode only the Search button searches. The action combo box
' decides which panels show. On Update the page collects the selected people, checks roles and
' field selections in NoPermissionsOrSelections, asks for confirmation and calls the matching bulk
' method.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Timers
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.Enums
Imports Valvivio.ResourceTools

Public Class BulkUpdatePage
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set while the Loaded handler resets the filters, so the criteria change events raised by
    ''' ClearFilters neither start the debounce timer nor run a search.
    ''' </summary>
    Private IsLoading As Boolean
    ''' <summary>
    ''' One-shot debounce timer, Nothing whenever no search is pending. Its Elapsed runs on a
    ''' thread-pool thread, so every access to it is guarded by WaitTimerLock.
    ''' </summary>
    Protected WithEvents WaitTimer As Timer
    Private ReadOnly WaitTimerLock As New Object

    ''' <summary>
    ''' Total people count taken from the current principal at construction; it is the denominator
    ''' of the "Displaying x / y" label.
    ''' </summary>
    Public Property PeopleNo As Long

    ''' <summary>
    ''' Result of the last successful search; Nothing after Loaded in manual mode, which the count
    ''' label in Loaded treats as zero.
    ''' </summary>
    Private SearchedPeople As List(Of Person)

    Public Property PhotoColumnVisibility As Boolean

    Private _commonOptionalFields As ObservableCollection(Of BulkUpdateOptionalFieldViewModel)

    ''' <summary>
    ''' Builds a new view-model list on every read, so any read discards the selections and values
    ''' held in the list returned before.
    ''' </summary>
    Public ReadOnly Property CommonOptionalFields As ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
        Get
            _commonOptionalFields = New ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
            For Each commonOptionalField As OptionalField In ApplicationSettings.CommonOptionalFields
                _commonOptionalFields.Add(New BulkUpdateOptionalFieldViewModel(commonOptionalField))
            Next
            Return _commonOptionalFields
        End Get
    End Property

    Private _siteOptionalFields As ObservableCollection(Of BulkUpdateOptionalFieldViewModel)

    ''' <summary>
    ''' Rebuilds the list from the selected site on each read; when no Site is selected, the list
    ''' built earlier (or Nothing, before any site) is returned unchanged.
    ''' </summary>
    Public ReadOnly Property SiteOptionalFields As ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
        Get
            If SitesComboBox.SelectedItem IsNot Nothing Then
                Dim site As Site = TryCast(SitesComboBox.SelectedItem, Site)
                If site IsNot Nothing Then
                    _siteOptionalFields = New ObservableCollection(Of BulkUpdateOptionalFieldViewModel)
                    For Each siteOptionalField As OptionalField In site.OptionalFields
                        _siteOptionalFields.Add(New BulkUpdateOptionalFieldViewModel(siteOptionalField, site))
                    Next
                End If
            End If

            Return _siteOptionalFields
        End Get
    End Property

    ''' <summary>
    ''' Filled by NoPermissionsOrSelections from the ticked field rows and read by
    ''' UpdateButton_Click when building the optional-field update; ClearOptionalFields empties
    ''' them.
    ''' </summary>
    Private ReadOnly CommonOptionalFieldSettings As New List(Of OptionalFieldsUpdateSettings)
    Private ReadOnly SiteOptionalFieldSettings As New List(Of OptionalFieldsUpdateSettings)

    Private LogFile As String

    Private LogWriter As StreamWriter

    ''' <summary>
    ''' True when the user's preference asks for explicit searches; the criteria events are then not
    ''' handled and the Search button is shown.
    ''' </summary>
    Private ManualSearch As Boolean

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Sub New()
        InitializeComponent()

        CheckSearchType()

        PeopleNo = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Count

    End Sub

    Private Sub BulkUpdatePage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The flag keeps the filter reset from scheduling a search; the single search below runs
        ' once the flag is cleared.
        IsLoading = True
        ClearFilters()
        IsLoading = False

        ActionComboBox.SelectedIndex = 0

        ClearOptionalFields()

        ' Moves to the first site and then clears the selection, so the combo box starts each
        ' visit with no site selected.
        SitesComboBox.SelectedIndex = 0
        SitesComboBox.SelectedIndex = -1

        ' Resetting to Nothing and then reading CommonOptionalFields binds a freshly built list,
        ' so values entered on an earlier visit are not carried over.
        CommonOptionalFieldsItemsControl.ItemsSource = Nothing
        CommonOptionalFieldsItemsControl.ItemsSource = CommonOptionalFields

        PhotoColumnVisibility = False

        ' Refreshing the view re-runs PersonType_Filter, so the role check is applied against the
        ' current principal.
        Dim personTypeCollectionViewSource As CollectionViewSource = DirectCast(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource)
        personTypeCollectionViewSource.View.Refresh()


        ' Re-read on each load, so a change to the manual-search preference takes effect on the
        ' next visit.
        CheckSearchType()

        ' In manual mode the grid starts empty until the user searches; otherwise results load at
        ' once.
        If ManualSearch Then
            SearchedPeople = Nothing
            If PeopleGridView IsNot Nothing Then
                PeopleGridView.ItemsSource = Nothing
                PeopleGridView.UnselectAll()
            End If
        Else
            SearchPeople()
        End If

        ' For example, no search yet with 250 people total shows "Displaying 0 / 250 people" in
        ' the localized words.
        DisplayCount.Content = $"{LocalizationExtension.GetResource("Displaying")} {If(SearchedPeople Is Nothing, 0, SearchedPeople.Count)} / {PeopleNo} {LocalizationExtension.GetResource("People").ToString.ToLower}"

        ActionComboBox.Focus()


    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click

        ClearFilters()

    End Sub

    ''' <summary>
    ''' Chooses manual or automatic search. The handler is always removed before any add, so
    ''' repeated calls from the constructor and each Loaded never attach FilterPropertyChanged
    ''' twice.
    ''' </summary>
    Private Sub CheckSearchType()

        ManualSearch = False

        If DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal) IsNot Nothing Then

            If DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
                ManualSearch = True
            End If

        End If

        ' The criteria object is a shared resource the filter controls bind to; its
        ' PropertyChanged event drives automatic searching.
        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

        If ManualSearch Then
            RemoveHandler searchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Visible
        Else
            RemoveHandler searchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
            AddHandler searchCriteria.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Collapsed
        End If

    End Sub

    ''' <summary>
    ''' Debounces criteria changes: the first change creates a 400 ms one-shot timer and each later
    ''' change restarts it, so typing five letters quickly yields one search 400 ms after the last
    ''' key.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        'Check the IsLoading flag before performing the search
        If IsLoading Then
            Exit Sub
        End If

        ' The lock keeps this UI-thread code from racing WaitTimerElapsed, which disposes the
        ' timer on another thread.
        SyncLock WaitTimerLock
        If WaitTimer Is Nothing Then
            WaitTimer = New Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            WaitTimer.BeginInit()
            ' AutoReset False makes the timer fire once; setting Enabled between BeginInit and
            ' EndInit starts it when initialization ends.
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            ' Stop followed by Start restarts the full 400 ms interval.
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Tears the timer down under the lock so the next change creates a new one, then hands the
    ''' search to the UI thread because SearchPeople touches controls.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As ElapsedEventArgs)

        SyncLock WaitTimerLock
        ' Returns when another callback has already disposed the timer.
        If WaitTimer Is Nothing Then
            Exit Sub
        End If

        WaitTimer.Stop()

        RemoveHandler Me.WaitTimer.Elapsed, AddressOf WaitTimerElapsed
        WaitTimer.Close()
        WaitTimer.Dispose()
        WaitTimer = Nothing
        End SyncLock

        ' If manual mode was switched on while a timer was pending, the search is dropped.
        If ManualSearch Then Exit Sub

        Dispatcher.BeginInvoke(Sub() SearchPeople())

    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click

        SearchPeople()

    End Sub

    ''' <summary>
    ''' The grid and selection are cleared before querying, so if the connection-lost exception is
    ''' caught the grid stays empty.
    ''' </summary>
    Private Sub SearchPeople()

        If IsLoading Then
            Exit Sub
        End If

        If PeopleGridView Is Nothing Then Exit Sub

        PeopleGridView.ItemsSource = Nothing
        PeopleGridView.UnselectAll()

        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub

        ' Index 1 of the site filter is treated as the no-site choice; any other index clears the
        ' flag.
        If SiteFilterComboBox.SelectedIndex = 1 Then
            searchCriteria.NoSite = True
        Else
            searchCriteria.NoSite = False
        End If

        ' The visitor flag is only set here, not cleared, so it stays on the shared criteria
        ' object until the criteria are reset.
        If DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("EditVisitorsOnly") Then
            searchCriteria.AnyVisitorPersonType = True
        End If

        Try

            SearchedPeople = BulkUpdate.GetPeople(searchCriteria)

            DisplayCount.Content = $"{LocalizationExtension.GetResource("Displaying")} {SearchedPeople.Count} / {PeopleNo} {LocalizationExtension.GetResource("PeopleSmall")}"

            PeopleGridView.ItemsSource = SearchedPeople
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End Try


    End Sub

    ''' <summary>
    ''' Resets the site filter and the criteria. In automatic mode these changes raise criteria
    ''' events that schedule a search unless IsLoading is set, as in Loaded.
    ''' </summary>
    Private Sub ClearFilters()

        SiteFilterComboBox.SelectedIndex = 0

        Dim searchCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
        If searchCriteria Is Nothing Then Exit Sub

        searchCriteria.ClearSearchCriteria()

        searchCriteria.SearchPeopleOnly = True

        searchCriteria.PersonType = Nothing

    End Sub

    ''' <summary>
    ''' Filter for the person-type view: principals in the ViewVisitorsOnly role see only visitor
    ''' types; everyone else, including when no principal of the expected type is set, sees all
    ''' types.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)

        Dim principal As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

        If principal IsNot Nothing Then
            If principal.IsInRole("ViewVisitorsOnly") Then
                If Not DirectCast(e.Item, PersonType).IsVisitor Then
                    e.Accepted = False
                    Exit Sub
                End If
            End If
        End If

        e.Accepted = True

    End Sub

    ''' <summary>
    ''' Hides every action panel first, then shows only those the chosen action needs; index 0
    ''' leaves all of them hidden, the Update button included.
    ''' </summary>
    Private Sub ActionComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ActionComboBox.SelectionChanged

        SitesStackPanel.Visibility = Visibility.Collapsed
        OptionalFieldsPanel.Visibility = Visibility.Collapsed
        UpdateButton.Visibility = Visibility.Collapsed
        ClearButton.Visibility = Visibility.Collapsed
        FullUploadStackPanel.Visibility = Visibility.Collapsed

        If ActionComboBox.SelectedIndex > 0 Then

            ' Changing to another action discards field inputs and settings from the previous one.
            ClearOptionalFields()

            UpdateButton.Visibility = Visibility.Visible

            Select Case DirectCast(ActionComboBox.SelectedItem, BulkUpdatePeopleAction)

                Case BulkUpdatePeopleAction.Activate,
                     BulkUpdatePeopleAction.Deactivate,
                     BulkUpdatePeopleAction.Delete
                    FullUploadStackPanel.Visibility = Visibility.Visible

                Case BulkUpdatePeopleAction.EditOptionalFields,
                     BulkUpdatePeopleAction.ClearOptionalFields
                    SitesStackPanel.Visibility = Visibility.Visible
                    OptionalFieldsPanel.Visibility = Visibility.Visible
                    ClearButton.Visibility = Visibility.Visible

                Case BulkUpdatePeopleAction.AddPeopleToSite
                    SitesStackPanel.Visibility = Visibility.Visible

                Case BulkUpdatePeopleAction.RemovePeopleFromSite
                    SitesStackPanel.Visibility = Visibility.Visible
                    FullUploadStackPanel.Visibility = Visibility.Visible

            End Select

        End If

    End Sub

    ''' <summary>
    ''' Copies the grid selection, validates it through NoPermissionsOrSelections (which also builds
    ''' the optional-field settings), confirms, runs the action, reports the outcome and finally
    ''' clears the field inputs.
    ''' </summary>
    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click

        Dim selectedPeople As New List(Of Person)

        Using New WaitCursor
            For Each selectedPerson As Person In PeopleGridView.SelectedItems
                selectedPeople.Add(selectedPerson)
            Next
        End Using

        If selectedPeople.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectPerson"), Title)
            Exit Sub
        End If

        Dim action As BulkUpdatePeopleAction = DirectCast(ActionComboBox.SelectedItem, BulkUpdatePeopleAction)

        If NoPermissionsOrSelections(action) Then Exit Sub

        Dim dr As MessageBoxResult

        ' When site enrollment is enforced, removing people from a site gets a stronger warning
        ' with the error icon; No is the default button in both dialogs.
        If ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment AndAlso action = BulkUpdatePeopleAction.RemovePeopleFromSite Then
            dr = MessageBox.Show($"{LocalizationExtension.GetResource("BulkRemoveFromSiteDeletePeopleConfirm")}{Environment.NewLine}{Environment.NewLine}{LocalizationExtension.GetResource("BulkUpdateQuestion")}",
                Title, MessageBoxButton.YesNo,
                MessageBoxImage.Error, MessageBoxResult.No)

        Else
            dr = MessageBox.Show(LocalizationExtension.GetResource("BulkUpdateQuestion"),
                 Title, MessageBoxButton.YesNo,
                 MessageBoxImage.Exclamation, MessageBoxResult.No)
        End If

        If dr = MessageBoxResult.No Then
            Exit Sub
        End If

        Dim result As Boolean = False
        ' Credentials get a full upload unless the selected-credentials option is ticked; an unset
        ' check box counts as unticked.
        Dim credentialFullUpload = True

        If SelectedCredentialsUpload.IsChecked.GetValueOrDefault Then
            credentialFullUpload = False
        End If

        Try

            Using New WaitCursor
                Select Case action
                    Case BulkUpdatePeopleAction.Activate
                        result = SetIsActive(True, selectedPeople, credentialFullUpload)
                    Case BulkUpdatePeopleAction.Deactivate
                        result = SetIsActive(False, selectedPeople, credentialFullUpload)
                    Case BulkUpdatePeopleAction.Delete
                        ' Before deleting, the IDs are checked for people in sites the user cannot
                        ' see; any such result cancels the whole delete and is written to a log
                        ' file instead.
                        Dim badIDs As New StringBuilder
                        Dim peopleIDs = New List(Of Guid)(From p In selectedPeople Select p.ID)
                        badIDs.Append(PersonList.InSiteNotSeenByUser(peopleIDs))
                        If String.IsNullOrWhiteSpace(badIDs.ToString) Then
                            result = PersonList.BulkDeleteNoRefresh(peopleIDs, credentialFullUpload)
                            ' Re-runs the search so deleted people leave the grid; the other
                            ' actions leave the grid as it is.
                            SearchPeople()
                        Else
                            ' The log name carries only the day, and FileMode.Create truncates, so
                            ' a second failure on the same day replaces the earlier file.
                            LogFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                   $"Valvivio\Aurora\Bulk Delete Error Log {Date.Today:dd-MMM-yyyy}.txt")

                            LogWriter = New StreamWriter(File.Open(LogFile, FileMode.Create))

                            LogWriter.WriteLine($"{Utils.GetResource("PeopleInSiteNotSeen")}{Environment.NewLine}")

                            LogWriter.WriteLine(badIDs)

                            LogWriter.Close()

                            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseCheckBulkDeleteLogFile"), Title)
                            ' Opens the log with the shell's default handler for text files.
                            Process.Start(LogFile)

                            ' Leaving here skips the result message and the ClearOptionalFields
                            ' call at the end.
                            Exit Sub
                        End If
                    Case BulkUpdatePeopleAction.EditOptionalFields,
                         BulkUpdatePeopleAction.ClearOptionalFields
                        Dim peopleIDs = New List(Of Guid)(From p In selectedPeople Select p.ID)
                        ' Uses the settings lists that NoPermissionsOrSelections filled just
                        ' before.
                        Dim bulkUpdateSettings As OptionalFieldsBulkUpdateSettings = New OptionalFieldsBulkUpdateSettings(peopleIDs, CommonOptionalFieldSettings, SiteOptionalFieldSettings)
                        result = PersonOptionalFieldList.BulkUpdate(bulkUpdateSettings)
                    Case BulkUpdatePeopleAction.AddPeopleToSite
                        result = AddPeopleToSite(selectedPeople)
                    Case BulkUpdatePeopleAction.RemovePeopleFromSite
                        Dim peopleIDs = New List(Of Guid)(From p In selectedPeople Select p.ID)
                        result = RemovePeopleFromSite(peopleIDs, credentialFullUpload)
                End Select
            End Using

            If result Then
                HelperFunctions.DisplayInfoMessage(LocalizationExtension.GetResource("BulkUpdateFinished"), Title)
            Else
                HelperFunctions.DisplayInfoMessage(LocalizationExtension.GetResource("BulkUpdateFailed"), Title)
            End If

        Catch ex As Exception
            ' Any exception from the actions is shown and logged, after which execution continues
            ' to ClearOptionalFields.
            HelperFunctions.DisplayExceptionMessageLogError("Bulk Update Error", LocalizationExtension.GetResource("BulkUpdateError"),
                                         Title, ex)
        End Try

        ClearOptionalFields()

    End Sub

    ''' <summary>
    ''' Returns True, after showing a message, when the update must not run. Delete needs
    ''' Delete-People; every other action needs Edit-People plus its own selections. For the
    ''' optional-field actions it rebuilds both settings lists as a side effect, which
    ''' UpdateButton_Click relies on.
    ''' </summary>
    Private Function NoPermissionsOrSelections(action As BulkUpdatePeopleAction) As Boolean

        If action = BulkUpdatePeopleAction.Delete Then
            If Not Threading.Thread.CurrentPrincipal.IsInRole("Delete-People") Then
                HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission"), LocalizationExtension.GetResource("DeletePeople")), Title)
                Return True
            End If
        Else
            If Not Threading.Thread.CurrentPrincipal.IsInRole("Edit-People") Then
                HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission"), LocalizationExtension.GetResource("EditPeople")), Title)
                Return True
            End If
            Select Case action
                Case BulkUpdatePeopleAction.EditOptionalFields, BulkUpdatePeopleAction.ClearOptionalFields
                    Dim setFlag As Boolean = False
                    ' The flag passed into each setting is True only for EditOptionalFields and
                    ' False for ClearOptionalFields.
                    If action = BulkUpdatePeopleAction.EditOptionalFields Then setFlag = True
                    CommonOptionalFieldSettings.Clear()
                    SiteOptionalFieldSettings.Clear()
                    For Each commonOptionalField As BulkUpdateOptionalFieldViewModel In CommonOptionalFieldsItemsControl.Items
                        If commonOptionalField.Selected Then
                            CommonOptionalFieldSettings.Add(New OptionalFieldsUpdateSettings(commonOptionalField.OptionalField.ID, commonOptionalField.Value, setFlag))
                        End If
                    Next
                    ' Site rows are read only when a Site is selected; with none, only the common
                    ' fields count.
                    Dim site As Site = TryCast(SitesComboBox.SelectedItem, Site)
                    If site IsNot Nothing Then
                        For Each siteOptionalField As BulkUpdateOptionalFieldViewModel In SiteOptionalFieldsItemsControl.Items
                            If siteOptionalField.Selected Then
                                SiteOptionalFieldSettings.Add(New OptionalFieldsUpdateSettings(site, siteOptionalField.OptionalField.ID, siteOptionalField.Value, setFlag))
                            End If
                        Next
                    End If
                    If CommonOptionalFieldSettings.Count = 0 AndAlso SiteOptionalFieldSettings.Count = 0 Then
                        HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectOptionalField"), Title)
                        Return True
                    End If
                    Dim errorMessages = New List(Of String)
                    ' Repeated validation messages are shown once, so one error raised by several
                    ' fields appears a single time.
                    If Not ValidationHelper.IsValid(Me, errorMessages) Then
                        Dim builder = New StringBuilder()
                        builder.Append(LocalizationExtension.GetResource("OptionalField"))
                        Dim errorList = New List(Of String)
                        For Each errorMessage As String In errorMessages
                            If Not errorList.Contains(errorMessage) Then
                                builder.AppendLine(errorMessage)
                                errorList.Add(errorMessage)
                            End If
                        Next
                        HelperFunctions.DisplayErrorMessage(builder.ToString(), Title)
                        Return True
                    End If
                ' Both site actions need a selected Site; without one the update stops here with a
                ' message.
                Case BulkUpdatePeopleAction.AddPeopleToSite, BulkUpdatePeopleAction.RemovePeopleFromSite
                    Dim site As Site = TryCast(SitesComboBox.SelectedItem, Site)
                    If site Is Nothing Then
                        HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectSite"), Title)
                        Return True
                    End If
            End Select
        End If

        Return False

    End Function

    ''' <summary>
    ''' Acts only for the two optional-field actions, the only ones that show this button.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click

        If DirectCast(ActionComboBox.SelectedItem, BulkUpdatePeopleAction) = BulkUpdatePeopleAction.EditOptionalFields OrElse
            DirectCast(ActionComboBox.SelectedItem, BulkUpdatePeopleAction) = BulkUpdatePeopleAction.ClearOptionalFields Then
            ClearOptionalFields()
        End If

    End Sub

    ''' <summary>
    ''' For example, Deactivate builds one setting ("IsActive", False) and applies it to every
    ''' selected person in a single PersonList.BulkUpdate call.
    ''' </summary>
    Private Function SetIsActive(isActiveValue As Boolean, people As List(Of Person), credentialFullUpload As Boolean) As Boolean

        Dim bulkUpdateSettings As PersonBulkUpdateSettings =
            New PersonBulkUpdateSettings(people, credentialFullUpload)
        bulkUpdateSettings.UpdateSettings.Add(
            New PersonUpdateSetting("IsActive", isActiveValue))

        Return PersonList.BulkUpdate(bulkUpdateSettings)

    End Function

    ''' <summary>
    ''' Resets the input controls inside both field lists by walking their visual children rather
    ''' than the view models, then empties both settings lists. Only controls already created in the
    ''' visual tree are reached.
    ''' </summary>
    Private Sub ClearOptionalFields()

        For Each autoCompleteBox As RadAutoCompleteBox In Me.CommonOptionalFieldsItemsControl.ChildrenOfType(Of RadAutoCompleteBox)()
            If autoCompleteBox.SearchText <> "" Then autoCompleteBox.SearchText = ""
        Next

        For Each checkBox As CheckBox In CommonOptionalFieldsItemsControl.ChildrenOfType(Of CheckBox)()
            checkBox.IsChecked = New Boolean?(False)
        Next

        CommonOptionalFieldSettings.Clear()

        For Each autoCompleteBox As RadAutoCompleteBox In Me.SiteOptionalFieldsItemsControl.ChildrenOfType(Of RadAutoCompleteBox)()
            If autoCompleteBox.SearchText <> "" Then autoCompleteBox.SearchText = ""
        Next

        For Each checkBox As CheckBox In Me.SiteOptionalFieldsItemsControl.ChildrenOfType(Of CheckBox)()
            checkBox.IsChecked = New Boolean?(False)
        Next

        SiteOptionalFieldSettings.Clear()

    End Sub

    ''' <summary>
    ''' Returns False when no Site is selected; NoPermissionsOrSelections rejects that case before
    ''' this is called.
    ''' </summary>
    Private Function AddPeopleToSite(people As List(Of Person)) As Boolean
        Dim site As Site = TryCast(SitesComboBox.SelectedItem, Site)
        If site Is Nothing Then Return False
        Return PersonList.BulkAddToSite(people, site)
    End Function

    Private Function RemovePeopleFromSite(peopleIDs As List(Of Guid), credentialFullUpload As Boolean) As Boolean
        Dim site As Site = TryCast(SitesComboBox.SelectedItem, Site)
        If site Is Nothing Then Return False
        Return PersonList.BulkRemoveFromSite(peopleIDs, site,
                                             credentialFullUpload)
    End Function

    ''' <summary>
    ''' Site fields are rebound only while the optional-fields panel is visible; the Nothing checks
    ''' cover events raised before the named controls exist.
    ''' </summary>
    Private Sub SitesComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesComboBox.SelectionChanged

        If OptionalFieldsPanel Is Nothing OrElse SiteOptionalFieldsItemsControl Is Nothing Then
            Exit Sub
        End If

        If OptionalFieldsPanel.Visibility = Visibility.Visible Then

            If sender.SelectedItem IsNot Nothing Then
                SiteOptionalFieldsItemsControl.ItemsSource = SiteOptionalFields
            Else
                SiteOptionalFieldsItemsControl.ItemsSource = Nothing
            End If

        End If

    End Sub

    ''' <summary>
    ''' When the box loses focus with an item chosen, copies that item into the search text so the
    ''' shown text matches the chosen suggestion.
    ''' </summary>
    Private Sub OptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)

        Dim textBox As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)

        If textBox IsNot Nothing Then

            Dim optionalFieldListElement As BulkUpdateOptionalFieldViewModel = TryCast(textBox.DataContext, BulkUpdateOptionalFieldViewModel)

            If optionalFieldListElement IsNot Nothing Then

                If textBox.SelectedItem IsNot Nothing Then
                    textBox.SetValue(RadAutoCompleteBox.SearchTextProperty, textBox.GetValue(RadAutoCompleteBox.SelectedItemProperty))
                End If

            End If


        End If

    End Sub

    ''' <summary>
    ''' Same handling as OptionalFieldTextBox_LostFocus, used for the site field boxes.
    ''' </summary>
    Private Sub SiteOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)

        Dim textBox As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)

        If textBox IsNot Nothing Then

            Dim optionalFieldListElement As BulkUpdateOptionalFieldViewModel = TryCast(textBox.DataContext, BulkUpdateOptionalFieldViewModel)

            If optionalFieldListElement IsNot Nothing Then

                If textBox.SelectedItem IsNot Nothing Then
                    textBox.SetValue(RadAutoCompleteBox.SearchTextProperty, textBox.GetValue(RadAutoCompleteBox.SelectedItemProperty))
                End If

            End If


        End If

    End Sub

    ''' <summary>
    ''' After a grid column filter, the label counts only the rows still shown; for example 12 of 40
    ''' results left reads 12 / PeopleNo.
    ''' </summary>
    Private Sub PeopleGridView_Filtered(sender As Object, e As GridViewFilteredEventArgs) Handles PeopleGridView.Filtered
        DisplayCount.Content = $"{LocalizationExtension.GetResource("Displaying")} {PeopleGridView.Items.Count} / {PeopleNo} {LocalizationExtension.GetResource("PeopleSmall")}"
    End Sub

End Class
