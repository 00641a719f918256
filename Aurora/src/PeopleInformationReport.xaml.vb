' A WPF page lets the user filter people, pick rows in a grid, and then either open a report
' viewer or export the selection to a CSV file. The search criteria are a page resource of type
' PersonSearchCriteria. Unless the current principal's preferences enable manual search, every
' criteria change restarts a 400 ms one-shot timer, and when it fires the search is marshalled
' back to the UI thread. Both report buttons run ParametersCorrect first. They then derive NoSite
' and SiteID from the site combo index: 1 means no site, above 1 means a specific Site, and 0
' leaves both unset.
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data

Class PeopleInformationReport
	Inherits Page
	Implements INotifyPropertyChanged

	Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

	''' <summary>
	''' True only while Loaded resets the filters, so the resulting criteria changes do not start a
	''' debounced search.
	''' </summary>
	Private IsLoading As Boolean
	''' <summary>
	''' Exists only while a search is pending and is created anew for each burst of changes. It is
	''' shared with the timer's Elapsed handler, which runs on another thread, so it is only touched
	''' under WaitTimerLock.
	''' </summary>
	Protected WithEvents WaitTimer As System.Timers.Timer
	Private ManualSearch As Boolean
	Private ReadOnly WaitTimerLock As New Object

	Public Sub New()

		InitializeComponent()

		' Also re-run on each Loaded, so the handler wiring and button visibility follow the
		' principal at that moment.
		CheckSearchType()

	End Sub

	Private Sub PeopleInformationReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

		CheckSearchType()

		IncludeOptionalFields.IsChecked = False
		IncludePicture.IsChecked = False
		IncludeComments.IsChecked = False
		PrintListRadioButton.IsChecked = True
		ShowPhotosCheckBox.IsChecked = False

		IsLoading = True

		' If these resets raise PropertyChanged, the IsLoading flag makes FilterPropertyChanged
		' ignore them.
		ClearFilters()

		IsLoading = False

		' Refreshing the view reapplies PersonType_Filter for the current principal.
		CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()

		' In automatic mode the grid is filled at once; in manual mode it stays empty until the
		' Search button is clicked.
		If ManualSearch = False Then
			SearchPeople()
		End If

		RunReportButton.Focus()

	End Sub

	Private Sub PeopleGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PeopleGridView.Loaded

		PeopleGridView.UnselectAll()

	End Sub

	Private Sub CheckSearchType()

		ManualSearch = False
		If CType(Thread.CurrentPrincipal, ValvivioPrincipal) IsNot Nothing Then
			If CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
				ManualSearch = True
			End If
		End If

		Dim Criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
		If ManualSearch Then
			' Manual mode never listens to criteria changes; searching waits for the visible
			' Search button.
			RemoveHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged
			SearchButton.Visibility = Windows.Visibility.Visible
		Else
			RemoveHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged
			' Removing before adding keeps exactly one subscription even when this runs from both
			' the constructor and Loaded.
			AddHandler Criteria.PropertyChanged, AddressOf FilterPropertyChanged
			SearchButton.Visibility = Windows.Visibility.Collapsed
		End If
	End Sub


	Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

		If IsLoading Then
			Return
		End If

		' Debounce: the first change creates a one-shot 400 ms timer, and later changes restart
		' its countdown. For example, changes at 0 ms and 300 ms lead to a single search at about
		' 700 ms.
		SyncLock WaitTimerLock
		If WaitTimer Is Nothing Then
			WaitTimer = New System.Timers.Timer(400)
			AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
			WaitTimer.BeginInit()
			WaitTimer.AutoReset = False
			WaitTimer.Enabled = True
			WaitTimer.EndInit()
		Else
			WaitTimer.Stop()
			WaitTimer.Start()
		End If
		End SyncLock
		Return

	End Sub

	''' <summary>
	''' Runs on a thread-pool thread. Under the lock it disposes the timer and clears the field, so
	''' the next change builds a fresh one. The Nothing check covers an Elapsed call that arrives
	''' after teardown.
	''' </summary>
	Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
		SyncLock WaitTimerLock
		If WaitTimer Is Nothing Then
			Return
		End If
		WaitTimer.Stop()
		RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
		WaitTimer.Close()
		WaitTimer.Dispose()
		WaitTimer = Nothing
		End SyncLock
		If ManualSearch Then
			Return
		End If
		' SearchPeople reads and sets UI controls, so it must run on the page's Dispatcher thread.
		Dispatcher.BeginInvoke(DirectCast(Sub()
											   SearchPeople()
										   End Sub, Action))
	End Sub

	Private Sub SearchPeople()

		Dim Criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)

		If Criteria Is Nothing Then
			Exit Sub
		End If

		' The NoSite flag is kept in step with the combo on every search; any index other than 1
		' clears it.
		If SiteFilterComboBox.SelectedIndex = 1 Then
			Criteria.NoSite = True
		Else
			Criteria.NoSite = False
		End If

		Dim People As List(Of Person) = CreateReport.GetPeople(Criteria)
		' Replacing ItemsSource discards the grid's previous selection.
		PeopleGridView.ItemsSource = People

	End Sub

	Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click

		ClearFilters()

	End Sub

	Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click

		SearchPeople()

	End Sub

	Private Sub ClearFilters()
		' Runs even when the criteria resource is missing, so the site combo always returns to its
		' first entry.
		SiteFilterComboBox.SelectedIndex = 0
		Dim Criteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
		If Criteria Is Nothing Then
			Exit Sub
		End If
		Criteria.ClearSearchCriteria()
		Criteria.PersonType = Nothing
	End Sub

	Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)

		Dim Principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
		' Users in the ViewVisitorsOnly role see only visitor person types. With no
		' ValvivioPrincipal, every type is accepted.
		If Principal IsNot Nothing AndAlso Principal.IsInRole("ViewVisitorsOnly") Then
			' Only visitor person types pass for users in that role.
			Dim PerType As PersonType = CType(e.Item, PersonType)
			If Not PerType.IsVisitor Then
				e.Accepted = False
				Exit Sub
			End If
		End If
		e.Accepted = True

	End Sub

	''' <summary>
	''' Checks run in this order: connectivity, permission, a non-empty selection, then size limits.
	''' The first failure shows a message and returns False.
	''' </summary>
	Private Function ParametersCorrect() As Boolean

		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
			Return False
		End If

		If Not ValvivioPrincipal.IsInAnyRole("CanRunReports", "View-People") Then
			HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
			Return False
		End If

		If PeopleGridView.SelectedItems.Count = 0 Then
			HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPerson"), Title)
			Return False
		End If

		' Only detailed reports are size-limited. At 2000 or more the report is refused. From 101
		' to 1999 the user is asked: Yes switches to a list report with all extras off, No keeps
		' the detailed report, and Cancel aborts. For example, 150 rows with Yes gives a list
		' report of 150 people.
		If DetailedReportRadioButton.IsChecked Then
			If PeopleGridView.SelectedItems.Count >= 2000 Then
				HelperFunctions.DisplayErrorMessage(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("PeopleReportParametersWarning", Nothing)), PeopleGridView.SelectedItems.Count), Title)
				Return False
			ElseIf PeopleGridView.SelectedItems.Count > 100 Then
				Dim ShowWarning As MessageBoxResult = MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("PeopleReportWarning", Nothing)), PeopleGridView.SelectedItems.Count), Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
				If ShowWarning = MessageBoxResult.Yes Then
					DetailedReportRadioButton.IsChecked = False
					IncludeOptionalFields.IsChecked = False
					IncludePicture.IsChecked = False
					IncludeComments.IsChecked = False
				ElseIf ShowWarning = MessageBoxResult.Cancel Then
					Return False
				End If
			End If
		End If

		Return True

	End Function

	Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

		Try

			If Not ParametersCorrect() Then Exit Sub

			' Put the guids into a list.
			Dim PeopleIDs As New List(Of Guid)
			For Each P As Person In PeopleGridView.SelectedItems
				PeopleIDs.Add(P.ID)
			Next

			Dim NoSite As Boolean = False
			If SiteFilterComboBox.SelectedIndex = 1 Then
				NoSite = True
			End If

			Dim SiteID As Guid = Guid.Empty
			' Indexes above 1 are assumed to hold Site items; 0 and 1 are the fixed entries
			' handled above.
			If SiteFilterComboBox.SelectedIndex > 1 Then
				SiteID = CType(SiteFilterComboBox.SelectedItem, Site).ID
			End If

			Dim ReportViewer As New ValvivioDialogWindow
			ReportViewer.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
			' The checkbox values are read after ParametersCorrect, so a Yes answer to the size
			' warning is reflected here.
			ReportViewer.Content = New ReportViewerPage(PeopleIDs, NoSite, SiteID, DetailedReportRadioButton.IsChecked.Value, IncludeOptionalFields.IsChecked.Value, IncludePicture.IsChecked.Value, IncludeComments.IsChecked.Value)
			ReportViewer.WindowStartupLocation = WindowStartupLocation.CenterOwner
			ReportViewer.WindowState = WindowState.Maximized
			ReportViewer.ShowDialog()

		Catch ex As ValvivioDatabaseConnectionLostException
			HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
		End Try

	End Sub

	Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click

		Dim PersonDataTable As DataTable
		Dim PeopleIDs As New List(Of Guid)

		' The outer Try handles a lost database connection; the inner one reports any failure
		' while writing or opening the file.
		Try
			If Not ParametersCorrect() Then Exit Sub

			' Put the Guid collection into a list.
			For Each P As Person In PeopleGridView.SelectedItems
				PeopleIDs.Add(P.ID)
			Next

			' Work out which NoSite property to search for.
			Dim NoSite As Boolean = False
			If SiteFilterComboBox.SelectedIndex = 1 Then
				NoSite = True
			End If

			' Get the ID if a specific site is selected.
			Dim SiteID As Guid = Guid.Empty
			If SiteFilterComboBox.SelectedIndex > 1 Then
				SiteID = CType(SiteFilterComboBox.SelectedItem, Site).ID
			End If

			PersonDataTable = CreateReport.PeopleListForExport(PeopleIDs, NoSite, SiteID)
			' A Nothing table ends the export without a message.
			If PersonDataTable Is Nothing Then
				Return
			End If

			Try

				' The folder is a subfolder of the user's Documents named after the page title,
				' created on first use.
				Dim ReportFolder As String = String.Format("{0}\{1}\", Environment.GetFolderPath(Environment.SpecialFolder.Personal), Title)
				If Not Directory.Exists(ReportFolder) Then
					Directory.CreateDirectory(ReportFolder)
				End If

				' ReportFolder already ends in a backslash, so a title "People" gives "...\People\
				' People.csv".
				Dim CSVFileName As String = String.Format("{0} {1}.csv", ReportFolder, Title)

				Dim WorkingEnumerable As IEnumerable(Of String)

				' The header list must line up with the table's columns. Without a custom
				' identifier, dropping CustomID keeps them aligned with the shorter list.
				If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
					WorkingEnumerable = New String() {
						Utils.GetResource("Surname"), Utils.GetResource("GivenName"), Utils.GetResource("Active"), Utils.GetResource("PersonType"), ApplicationSettings.AppSettings.CustomPersonIdentifier.Name, Utils.GetResource("Site"), Utils.GetResource("Credential"), Utils.GetResource("CredentialActive"), Utils.GetResource("CredentialType"),
						Utils.GetResource("CredentialDescription"), Utils.GetResource("ValidFrom"), Utils.GetResource("ValidTo"), Utils.GetResource("LimitedNumberUses"), Utils.GetResource("OriginalLimitedNumberUses")}
				Else
					PersonDataTable.Columns.Remove("CustomID")
					WorkingEnumerable = New String() {
						Utils.GetResource("Surname"), Utils.GetResource("GivenName"), Utils.GetResource("Active"), Utils.GetResource("PersonType"), Utils.GetResource("Site"), Utils.GetResource("Credential"), Utils.GetResource("CredentialActive"), Utils.GetResource("CredentialType"),
						Utils.GetResource("CredentialDescription"), Utils.GetResource("ValidFrom"), Utils.GetResource("ValidTo"), Utils.GetResource("LimitedNumberUses"), Utils.GetResource("OriginalLimitedNumberUses")}
				End If

				Using writer As StreamWriter = New StreamWriter(CSVFileName)
					DataTableWriter.WriteDataTable(PersonDataTable, writer, True, WorkingEnumerable)
				End Using

				' Starting the file path opens the CSV in whichever application is associated with
				' it.
				System.Diagnostics.Process.Start(CSVFileName)

			Catch ex As Exception
				HelperFunctions.DisplayExceptionMessage(CStr(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), Title, ex)
			End Try

		Catch ex As ValvivioDatabaseConnectionLostException
			HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
		End Try

	End Sub

End Class
