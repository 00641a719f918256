' Collects the parameters for a people report (sites, a date range, a direction, people, person
' type and up to two common optional fields) and opens the result in a maximized report viewer
' dialog. The people list is driven by the shared "SearchCriteria" resource. In automatic mode
' each criteria change restarts a 400 ms one-shot timer, and the timer marshals SearchPeople onto
' the UI thread. In manual mode only the Search button runs it. CheckSearchType decides the mode
' and must run before ManualSearch is read. WaitTimer is shared across threads and is only touched
' under WaitTimerLock.
Imports System.ComponentModel
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PeopleInOutReport
	Inherits System.Windows.Controls.Page
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	Public Sub New()
		InitializeComponent()
		' Sets ManualSearch and the criteria subscription before the page loads; Loaded runs it
		' again.
		CheckSearchType()
	End Sub
#Region "Initialization"
	Private Sub PeopleInOutReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' Re-reading the preference here is harmless, because CheckSearchType removes the handler
		' before adding it, so it never subscribes twice.
		CheckSearchType()
		Me.ReportTabControl.SelectedIndex = 0

		' Defaults are all sites and the past week. For example, at 14:00 on the 10th, From
		' becomes the 3rd at 00:00:00 and To becomes the 10th at 23:59:59.
		Me.SiteGridView.SelectAll()
		Me.FromDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0).AddDays(-7)
		Me.ToDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 23, 59, 59)
		Me.DirectionComboBox.SelectedIndex = 0

		Me.PersonTypeCheckBox.IsChecked = False
		Me.SeparatePagesBySurnameInitialCheckBox.IsChecked = False
		Me.CommonOptionalFieldsGridView.UnselectAll()
		' CommonOptionalFieldsGridView_SelectionChanged ignores selections while this list is
		' Nothing, so it starts tracking from an empty list here.
		Me.IncludedCommonOptionalFields = New List(Of OptionalField)

		' If the box was unchecked, checking it fires IncludeAllPeopleCheckBox_Checked, which
		' clears the filters and the people grid.
		Me.IncludeAllPeopleCheckBox.IsChecked = True
		Me.ShowPhotosCheckBox.IsChecked = False

		' When application settings exist, the stored preference overrides the False default set
		' above.
		If ApplicationSettings.AppSettings IsNot Nothing Then Me.SeparatePagesBySurnameInitialCheckBox.IsChecked = ApplicationSettings.AppSettings.SeparateReportBySurname

		Me.RunReportButton.Focus()
	End Sub

    Private Sub IncludeAllPeopleCheckBox_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles IncludeAllPeopleCheckBox.Checked
        ' Clearing filters raises criteria changes that may start the timer, but SearchPeople
        ' exits at once while this box is checked, so the grid stays empty.
        ClearFilters()
        If (Not Me.PeopleGridView Is Nothing) Then
            Me.PeopleGridView.UnselectAll()
            ' ItemsSource is cleared before Items.Clear, because WPF does not allow Items to be
            ' modified while an ItemsSource is set.
            Me.PeopleGridView.ItemsSource = Nothing
            Me.PeopleGridView.Items.Clear()
        End If
    End Sub

    Private Sub IncludeAllPeopleCheckBox_Unchecked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles IncludeAllPeopleCheckBox.Unchecked
        CheckSearchType()
        ' In manual mode the list is filled only when the Search button is clicked.
        If ManualSearch Then Exit Sub

        SearchPeople()
    End Sub

    Private Sub SiteGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        ' Site changes only matter when people are being picked individually.
        If Me.IncludeAllPeopleCheckBox.IsChecked Then Exit Sub
        If Me.PeopleGridView Is Nothing Then Exit Sub

        CheckSearchType()
        If ManualSearch Then Exit Sub

        SearchPeople()
    End Sub
#End Region
#Region "Search"
    Private IsLoading As Boolean
    Protected WithEvents WaitTimer As Timers.Timer
    Private ReadOnly WaitTimerLock As New Object
    Private IncludedCommonOptionalFields As List(Of OptionalField)

    Private ManualSearch As Boolean
    ''' <summary>
    ''' Defaults to automatic searching unless the current principal's preferences enable manual
    ''' people search.
    ''' </summary>
    Private Sub CheckSearchType()
        ManualSearch = False

        If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal) IsNot Nothing Then
            If CType(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then ManualSearch = True
        End If

		Dim Criteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)

		If ManualSearch Then
            ' In manual mode the handler is only detached, so criteria edits stop triggering
            ' searches.
            RemoveHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged

			Me.SearchButton.Visibility = System.Windows.Visibility.Visible
		Else
            RemoveHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged
            ' Removing before adding keeps exactly one subscription however often this runs.
            AddHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged

			Me.SearchButton.Visibility = System.Windows.Visibility.Hidden
		End If
	End Sub

    ''' <summary>
    ''' Debounce for criteria changes. Several quick edits, such as typing a name, end in a single
    ''' search 400 ms after the last change.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If Me.IsLoading Then Exit Sub

        SyncLock WaitTimerLock
        If Me.WaitTimer Is Nothing Then
            Me.WaitTimer = New System.Timers.Timer(400)
            AddHandler Me.WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            WaitTimer.BeginInit()
            ' AutoReset False makes the timer fire only once. The elapsed handler then disposes
            ' it.
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            ' Stopping and then starting again restarts the full 400 ms interval from now.
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a timer thread. It discards the timer under the lock, so the next change creates a
    ''' fresh one, and a callback arriving after the timer was cleared does nothing.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        SyncLock WaitTimerLock
        If WaitTimer Is Nothing Then Exit Sub

        Me.WaitTimer.Stop()
        RemoveHandler Me.WaitTimer.Elapsed, AddressOf WaitTimerElapsed
        Me.WaitTimer.Close()
        Me.WaitTimer.Dispose()
        Me.WaitTimer = Nothing
        End SyncLock

        ' The mode may have switched to manual while the timer was waiting.
        If Me.ManualSearch Then Exit Sub

        ' SearchPeople reads and sets WPF controls, so it has to run on the dispatcher thread.
        Me.Dispatcher.BeginInvoke(Sub() SearchPeople())
    End Sub

    Private Sub SearchPeople()
        If Me.IncludeAllPeopleCheckBox.IsChecked Then Exit Sub

        ' With no sites selected the list is emptied instead of searching.
        If Me.SiteGridView.SelectedItems.Count = 0 Then Me.PeopleGridView.ItemsSource = Nothing : Exit Sub

        Dim Criteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If Criteria Is Nothing Then Exit Sub

        Using New WaitCursor
            ' SiteIDs is rebuilt from the current site selection on every search, so earlier
            ' selections don't linger.
            Criteria.SiteIDs.Clear()
            For Each Site As Site In Me.SiteGridView.SelectedItems
                Criteria.SiteIDs.Add(Site.ID)
            Next

            ' The query runs inside the WaitCursor scope, so the busy cursor covers its whole
            ' duration.
            Dim ReportPeople As List(Of Person) = CreateReport.GetPeople(Criteria)

            Me.PeopleGridView.ItemsSource = ReportPeople
        End Using
	End Sub

	Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
		ClearFilters()
	End Sub

	Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
		SearchPeople()
	End Sub

	Private Sub ClearFilters()
		Dim SearchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
		If SearchCriteria Is Nothing Then Exit Sub

		SearchCriteria.ClearSearchCriteria()
		' PersonType is reset explicitly in addition to the general clear.
		SearchCriteria.PersonType = Nothing
	End Sub

	''' <summary>
	''' Filter for the person type list. Principals in the ViewVisitorsOnly role see only visitor
	''' types. Everyone else, including when the principal is not a ValvivioPrincipal, sees every
	''' type.
	''' </summary>
	Private Sub PersonType_Filter(sender As Object, e As Windows.Data.FilterEventArgs)
		Dim CurrentPrincipal As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

		If CurrentPrincipal IsNot Nothing Then
			If CurrentPrincipal.IsInRole("ViewVisitorsOnly") Then
				If CType(e.Item, PersonType).IsVisitor = False Then
					e.Accepted = False
					Exit Sub
				End If
			End If
		End If

		e.Accepted = True
	End Sub
#End Region
#Region "Run Report Button"
    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RunReportButton.Click
        ' The checks run in order, and the first failure shows its message and stops: connection,
        ' permission, dates present, date order, sites, then people.
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then HelperFunctions.DisplayDatabaseConnectionRunFailMessage() : Exit Sub

        If Not ValvivioPrincipal.IsInAnyRole("CanRunReports", "View-People", "View-Credentials") Then HelperFunctions.DisplayErrorMessage(String.Format(Valvivio.ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Me.Title), Me.Title) : Exit Sub

        If (Not Me.FromDate.SelectedValue Is Nothing AndAlso Not ToDate.SelectedValue Is Nothing) = False Then HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectReportDates"), Me.Title) : Exit Sub
        ' Both dates are known to be non-null here because of the line above.
        If Me.FromDate.SelectedValue > Me.ToDate.SelectedValue Then HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title) : Exit Sub

        If Me.SiteGridView.SelectedItems.Count = 0 Then HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title) : Exit Sub

        If Not Me.IncludeAllPeopleCheckBox.IsChecked Then
            If Me.PeopleGridView.SelectedItems.Count = 0 Then HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPeople"), Me.Title) : Exit Sub
            ' Selections of 2000 or more people are refused. For example, 1999 passes and 2000
            ' shows the warning with the count.
            If Me.PeopleGridView.SelectedItems.Count >= 2000 Then
                HelperFunctions.DisplayErrorMessage(String.Format(CStr(Valvivio.ResourceTools.LocalizationExtension.GetResource("PeopleReportParametersWarning", Nothing)), Me.PeopleGridView.SelectedItems.Count), Me.Title)
                Exit Sub
            End If
        End If

        Try
            Dim SiteIDs As New System.Collections.Generic.List(Of System.Guid)
            Dim SiteNames As New System.Collections.Generic.List(Of String)
            For Each CurrentSite As Site In Me.SiteGridView.SelectedItems
                SiteIDs.Add(CurrentSite.ID)
                SiteNames.Add(CurrentSite.Name)
            Next

            Dim PeopleIDs As New System.Collections.Generic.List(Of System.Guid)
            Dim PeopleNames As New List(Of String)
            If Me.IncludeAllPeopleCheckBox.IsChecked Then
                ' In all-people mode PeopleIDs stays empty and the settings text shows only the
                ' localized "All" label.
                PeopleNames.Add(Utils.GetResource("All"))
            Else
                For Each Cardholder As Person In Me.PeopleGridView.SelectedItems
                    ' Duplicate IDs in the selection are skipped, so each person appears once in
                    ' both PeopleIDs and PeopleNames.
                    If Not PeopleIDs.Contains(Cardholder.ID) Then
                        PeopleIDs.Add(Cardholder.ID)
                        PeopleNames.Add(Cardholder.Name)
                    End If
                Next
            End If

            Dim OptionalFieldIDs As New System.Collections.Generic.List(Of System.Guid)
            Dim OptionalFieldNames As New System.Collections.Generic.List(Of String)
            For Each OptionalField As OptionalField In Me.CommonOptionalFieldsGridView.SelectedItems
                OptionalFieldIDs.Add(OptionalField.ID)
                OptionalFieldNames.Add(OptionalField.Name)
            Next

            'Build Report Settings
            Dim ReportSettings As New StringBuilder

            ' The settings text is built only when requested. Otherwise an empty string is passed
            ' to the viewer.
            If Me.IncludeReportSettingsCheckBox.IsChecked Then
                'Sites
                ReportSettings.AppendLine($"{Utils.GetResource("Sites")}: {String.Join(", ", SiteNames)}")

                'DateRange
                ReportSettings.AppendLine($"{Utils.GetResource("DateRange")}: {Me.FromDate.SelectedValue} {Utils.GetResource("To1").ToLower()} {Me.ToDate.SelectedValue}")

                'Direction
                ReportSettings.AppendLine($"{Utils.GetResource("Direction")}: {Me.DirectionComboBox.SelectedItem.Content}")

                'SelectedPeople
                ReportSettings.AppendLine($"{Utils.GetResource("SelectedPeople")}: {String.Join(", ", PeopleNames)}")

                'SeparatePagesBySurnameInitial
                If Me.SeparatePagesBySurnameInitialCheckBox.IsChecked Then
                    ReportSettings.AppendLine($"{Utils.GetResource("SeparatePagesBySurnameInitial")}: {Utils.GetResource("Selected")}")
                Else
                    ReportSettings.AppendLine($"{Utils.GetResource("SeparatePagesBySurnameInitial")}: {Utils.GetResource("NotSelected")}")
                End If

                'IncludePersonType
                If Me.PersonTypeCheckBox.IsChecked Then
                    ReportSettings.AppendLine($"{Utils.GetResource("IncludePersonType")}: {Utils.GetResource("Selected")}")
                Else
                    ReportSettings.AppendLine($"{Utils.GetResource("IncludePersonType")}: {Utils.GetResource("NotSelected")}")
                End If

                'OptionalFields
                If OptionalFieldIDs.Count > 0 Then
                    ReportSettings.AppendLine($"{Valvivio.ResourceTools.LocalizationExtension.GetResource("CommonOptionalField", Nothing)}: {String.Join(", ", OptionalFieldNames)}")
                End If
            End If

            Dim ReportSettingsText As String = ReportSettings.ToString

            'Show Report
            Dim Dialog As New ValvivioDialogWindow
            Dialog.Title = Valvivio.ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            ' The dates were validated as non-null above. The direction is passed as the combo box
            ' index, not its text.
            Dialog.Content = New Valvivio.ReportViewerPage(SiteIDs, PeopleIDs, Me.FromDate.SelectedValue.Value, Me.ToDate.SelectedValue.Value, Me.DirectionComboBox.SelectedIndex,
                                                         Me.IncludeReportSettingsCheckBox.IsChecked.Value,
                                                         Me.SeparatePagesBySurnameInitialCheckBox.IsChecked.Value,
                                                         Me.PersonTypeCheckBox.IsChecked.Value,
                                                         OptionalFieldIDs, ReportSettingsText)
            Dialog.WindowStartupLocation = WindowStartupLocation.CenterOwner
            Dialog.WindowState = WindowState.Maximized
            Dialog.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

    ''' <summary>
    ''' Keeps IncludedCommonOptionalFields in step with the grid selection and caps it at two
    ''' fields. For example, with two fields already included, selecting a third removes it from the
    ''' grid selection and shows a message.
    ''' </summary>
    Private Sub CommonOptionalFieldsGridView_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles CommonOptionalFieldsGridView.SelectionChanged
        If IncludedCommonOptionalFields Is Nothing Then Exit Sub

        'Remove Unselected Fields
        For Each UnselectedOptionalField As OptionalField In e.RemovedItems
            ' Fields are matched by ID, not by reference, so an equal field from another instance
            ' is still found.
            Dim ItemToBeRemoved As OptionalField = IncludedCommonOptionalFields.ToList.Find(Function(x) Object.Equals(x.ID, UnselectedOptionalField.ID))
            If Not ItemToBeRemoved Is Nothing Then IncludedCommonOptionalFields.Remove(ItemToBeRemoved)
        Next

        'Add Selected Fields
        For Each SelectedOptionalField As OptionalField In e.AddedItems
            Dim Index As Integer = IncludedCommonOptionalFields.ToList.FindIndex(Function(x) Object.Equals(x.ID, SelectedOptionalField.ID))

            If Index = -1 Then
                If IncludedCommonOptionalFields.Count >= 2 Then
                    ' This removal raises SelectionChanged again with the field in RemovedItems.
                    ' The field was never added to the list, so Find returns Nothing and the list
                    ' is unchanged.
                    Me.CommonOptionalFieldsGridView.SelectedItems.Remove(SelectedOptionalField)
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("MaximumOptionalFields"), Me.Title)
                Else
                    IncludedCommonOptionalFields.Add(SelectedOptionalField)
                End If
            End If
        Next
    End Sub

#End Region


End Class
