' Lets the user add, delete, validate and save the master holidays held in the shared
' ApplicationSettings.MasterHolidays collection. Selecting an item in HolidayListing sets the
' details panel's DataContext, and the add and delete buttons change the shared collection
' directly. On Loaded the page subscribes to the navigation service's Navigating event and to the
' collection's CollectionChanged event. Both subscriptions are removed only once ConfirmExit lets
' navigation proceed. Collection changes are relayed, through the listing's dispatcher, into the
' MasterHolidays list of the applicationSettings resource view model. Most actions first check
' DatabaseState.CanConnect and stop with a message when it is false.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Navigation
Imports Valvivio.Controls
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension
Partial Public Class MasterHolidaySetup : Inherits Page


	Public Shared RemoveMHCommand As New RoutedCommand

	''' <summary>
	''' Matches the signatures of AddItem and RemoveItem, so either can be queued with
	''' Dispatcher.BeginInvoke, taking the holiday and the target list as arguments.
	''' </summary>
	Private Delegate Sub AddItemDelegate(ByVal ptype As MasterHoliday, ByVal list As ObservableCollection(Of MasterHoliday) )
	Private Delegate Sub RemoveItemDelegate(ByVal ptype As MasterHoliday, ByVal list As ObservableCollection(Of MasterHoliday) )

	''' <summary>
	''' A constructor for the user control hosting class, this will initialize the componentns created in the XAML file
	''' </summary>
	''' <remarks></remarks>
	Public Sub New()
		MyBase.New()
		Me.InitializeComponent()
	End Sub

	''' <summary>
	''' Handles the Loaded event of the page, this setups that event handlers that need to be created for a navigation
	''' in the application. Otherwise, we update some permission-based controls, set the focus to a relevant control (To
	''' assist in keyboard shortcuts), and warn the user if we can't connect to the database so that they're aware of their
	''' surroundings.
	''' </summary>
	''' <param name="sender">The object that raised the event</param>
	''' <param name="e">The arguments provided with this event</param>
	''' <remarks></remarks>
	Private Sub MasterHolidaySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
		' The matching RemoveHandler runs in NavigationService_Navigating only after leaving is
		' confirmed, so a cancelled navigation keeps both subscriptions in place.
		AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
		' The collection may be Nothing, in which case no changes are relayed to the view model
		' list.
		If Not (ApplicationSettings.MasterHolidays Is Nothing) Then AddHandler ApplicationSettings.MasterHolidays.CollectionChanged, AddressOf MasterHolidayListChanged
		UpdatePermissionBindings()
		AddButton.Focus()
		' Only a warning: the page still loads when the database cannot be reached.
		If Not DatabaseState.CanConnect Then MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
	End Sub

#Region "Permissions"

	''' <summary>
	''' Updates bindings that are based on permissions so the display within the listbox updates on a login/logout
	''' </summary>
	''' <remarks></remarks>
	Private Sub UpdatePermissionBindings()
		' UpdateTarget re-reads each binding's source, so permission-driven visibility and enabled
		' states follow a login or logout without rebuilding the page.
		AddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
		HolidayDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()
		Dim generator As ItemContainerGenerator = HolidayListing.ItemContainerGenerator
		For i As Integer = 0 To HolidayListing.Items.Count - 1
			' ContainerFromIndex returns Nothing for items whose container has not been generated,
			' and those items are skipped.
			Dim item As ListBoxItem = TryCast(generator.ContainerFromIndex(i), ListBoxItem)
			If Not item Is Nothing Then
				Dim itemTemplate As DataTemplate = HolidayListing.ItemTemplate
				' Assumes the container's first visual child is a Border wrapping a
				' ContentPresenter; with any other container template, CType or DirectCast raises
				' an exception here.
				Dim itemBorder As Border = CType(VisualTreeHelper.GetChild(item, 0), Border)
				Dim presenter As ContentPresenter = DirectCast(itemBorder.Child, ContentPresenter)

				' FindName looks up the element inside the item's DataTemplate as applied to this
				' presenter; a template without the named element is skipped.
				Dim deleteBtn As Button = TryCast(presenter.ContentTemplate.FindName("DeleteButton", presenter), Button)
				If Not deleteBtn Is Nothing Then deleteBtn.GetBindingExpression(VisibilityProperty).UpdateTarget()

				Dim selectedPanel As StackPanel = TryCast(presenter.ContentTemplate.FindName("HolidayStackPanel", presenter), StackPanel)
                If Not selectedPanel Is Nothing Then selectedPanel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
			End If
		Next
	End Sub

#End Region

#Region "ListView CRUD Methods"

	''' <summary>
	''' Handles changing of the selected item in the HolidayList view so the detailss update
	''' to the current selection
	''' </summary>
	''' <param name="sender">The object that sent this event</param>
	''' <param name="e">The arguments associated with this event</param>
	''' <remarks></remarks>
	Private Sub HolidayListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles HolidayListing.SelectionChanged
		If HolidayListing.SelectedItem IsNot Nothing Then
			' Binding the details to the selected holiday makes edits in the details panel write
			' straight into that object in the shared collection.
			HolidayDetailsContent.DataContext = CType(HolidayListing.SelectedItem, MasterHoliday)
		Else
			' SelectedItem becomes Nothing when the selection is cleared, for example after the
			' selected holiday is deleted, which empties the details panel.
			HolidayDetailsContent.DataContext = Nothing
		End If
	End Sub

	''' <summary>
	''' Handles the clicking of add. This creates a default object and inserts it into the data source
	''' </summary>
	''' <param name="sender">The object that sent this event</param>
	''' <param name="e">The arguments associated with this event</param>
	''' <remarks></remarks>
	Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
		If Not DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Try
			'Create a new item and insert it into the data source.
			Dim newMH As New MasterHoliday()

			' Adding to the shared collection raises CollectionChanged, which
			' MasterHolidayListChanged relays to the view model's list for display.
			ApplicationSettings.MasterHolidays.Add(newMH)

		Catch ex As SecurityException
			' A SecurityException from the collection is reported as lacking permission to add.
			MessageBox.Show(String.Format(GetResource("NoPermissionToAdd", Nothing), GetResource("MasterHoliday", Nothing)), GetResource("MasterHoliday", Nothing), MessageBoxButton.OK, MessageBoxImage.Hand)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim msg As String = GetResource("AddError", Nothing)
			' The log entry is a header line followed by the exception text and then the stack
			' trace, each on its own line.
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Holiday Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(msg,GetResource("MasterHoliday", Nothing), MessageBoxButton.OK, MessageBoxImage.Hand)
		End Try
	End Sub

	''' <summary>
	''' Handles the clicking of delete. This will first prompt the user to ensure that they want
	''' to delete the selected holiday, then delete it.
	''' </summary>
	''' <param name="sender">The object that sent this event</param>
	''' <param name="e">The arguments associated with this event</param>
	''' <remarks></remarks>
	Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
		If Not DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Try
			' sender is typed Object, so DataContext is late-bound. The button sits in the item
			' template, so the holiday deleted is that button's row, not necessarily the ListBox
			' selection.
			Dim selectedHoliday As MasterHoliday = TryCast(sender.DataContext, MasterHoliday)
			If selectedHoliday Is Nothing Then Return

			If HelperFunctions.ConfirmDelete(Utils.GetResource("MasterHoliday"), selectedHoliday.Name, Me.Title, True) Then
				' A holiday that is still assigned needs a second confirmation on top of
				' ConfirmDelete.
				If selectedHoliday.IsAssigned() Then
					Dim caption As String = Utils.GetResource("MasterHoliday")
					Dim msg As String = String.Format(GetResource("ConfirmAssignedMasterHolidayDeletion", Nothing), selectedHoliday.Name)
					' No is the default button, and only an explicit Yes removes the assigned
					' holiday.
					Select Case MessageBox.Show(msg, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning, MessageBoxResult.No)
						Case MessageBoxResult.Yes
							ApplicationSettings.MasterHolidays.Remove(selectedHoliday)
					End Select
				Else
					ApplicationSettings.MasterHolidays.Remove(selectedHoliday)
				End If


			End If
		Catch ex As SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermissionToDelete", Nothing), GetResource("Holidays", Nothing)), Me.Title, MessageBoxButton.OK, MessageBoxImage.Hand)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception

			Dim msg As String = GetResource("DeleteError", Nothing)

			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))

			MessageBox.Show(msg, MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

#End Region

#Region "Save and Cancel"
	''' <summary>
	''' Returns True only when MasterHolidays.Save completes, or when the retry after a concurrency
	''' conflict succeeds. It returns False when the collection is Nothing, when validation fails or
	''' when any exception is caught.
	''' </summary>
	Public Function Save() As Boolean
		Dim saved As Boolean = False

		If Not DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			Return False
		End If

		'add permission to EDIT
		If Not Thread.CurrentPrincipal.IsInRole("Master") OrElse Not Thread.CurrentPrincipal.IsInRole("Edit-Holidays") Then
			' Both the Master and the Edit-Holidays roles are required; lacking either one stops
			' the save here.
			MessageBox.Show(String.Format(GetResource("NoPermissionToEdit", Nothing), GetResource("Holidays", Nothing)), MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Hand)
			Return False
		End If

		Dim stringList As List(Of String) = New List(Of String)
		Dim validationErrors As New List(Of ValvivioValidationError)

		If Not ApplicationSettings.MasterHolidays Is Nothing Then
			' Or, unlike OrElse, evaluates both operands, so the collection's Validate still fills
			' validationErrors even when binding validation has already failed.
			If Not ValidationHelper.IsValid(HolidayListing, stringList) Or Not ApplicationSettings.MasterHolidays.Validate(validationErrors) Then
				' Pushes the collection's errors back onto the listing's bindings so the invalid
				' fields are marked.
				ValidationHelper.RevalidateBindings(HolidayListing, validationErrors)
				Dim tempMessage As String
				For Each err As ValvivioValidationError In validationErrors
					' Reflection confirms a Name property exists before the late-bound
					' err.Instance.Name call. For example, a holiday named "Easter" gives "Easter:
					' <message>", while a blank name falls back to the instance's type name.
					If err.Instance.GetType.GetProperty("Name") IsNot Nothing Then
						If Not String.IsNullOrWhiteSpace(err.Instance.Name) Then
							tempMessage = String.Format("{0}: {1}", err.Instance.Name, err.ErrorMessage)
						Else
							tempMessage = String.Format("{0}: {1}", err.Instance.GetType.Name, err.ErrorMessage)
						End If
					Else
						tempMessage = String.Format("{0}: {1}", err.Instance.GetType.Name, err.ErrorMessage)
					End If

					' Skips messages already gathered from binding validation, so each text
					' appears once in the dialog.
					If Not stringList.Contains(tempMessage) Then stringList.Add(tempMessage)
				Next
				Dim errorMsg As New StringBuilder
				For Each s As String In stringList
					errorMsg.AppendLine(s)
				Next
				MessageBox.Show(errorMsg.ToString, MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Error)
				' saved is still False at this point.
				Return saved
			End If
			Try
				ApplicationSettings.MasterHolidays.Save()
				saved = True
			Catch ex As SecurityException
				MessageBox.Show(String.Format(GetResource("NoPermissionToEdit", Nothing), GetResource("Holidays", Nothing)), MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Hand)
			Catch ex As ValvivioValidationException
				' Errors raised during the save itself are shown on the bindings in the same way
				' as errors found before it.
				ValidationHelper.RevalidateBindings(HolidayListing, ex.InvalidPropertyErrors)
				MessageBox.Show(ex.Message, MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As ValvivioConcurrencyException
				Dim caption As String = GetResource("ConcurrencyExceptionTitle", Nothing)
				Dim msg As String = GetResource("ConcurrencyExceptionMessage", Nothing)
				Select Case MessageBox.Show(msg,caption, MessageBoxButton.YesNo, MessageBoxImage.Warning)
					Case MessageBoxResult.No
						' Answering No refreshes the collection with False and leaves saved False.
						ApplicationSettings.MasterHolidays.Refresh(False)
					Case Else
						ApplicationSettings.MasterHolidays.Refresh(True)
						' Answering Yes refreshes with True and calls Save again, and that call's
						' result becomes this one's. A repeated conflict prompts again, so the
						' loop ends only when the user answers No or the save stops conflicting.
						saved = Save()
				End Select
			Catch ex As ValvivioDatabaseConnectionLostException
				MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As Exception
				Dim msg As String = GetResource("SaveError", Nothing)

				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))


				MessageBox.Show(msg, MyBase.Title, MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
		End If

		Return saved
	End Function

    ''' <summary>
    ''' Refres the page data from the database
    ''' </summary>
    ''' <remarks></remarks>
	Public Sub Refresh()
		If Not ApplicationSettings.MasterHolidays Is Nothing Then
			' Uses the same Refresh(True) call as an accepted concurrency retry.
			ApplicationSettings.MasterHolidays.Refresh(True)
		End If
	End Sub

	''' <summary>
	''' Returns True when the collection is Nothing or unmodified, and True after No once the
	''' changes are rejected. After Yes it returns Save's result, so a failed save keeps the user on
	''' the page. Cancel or closing the dialog returns False.
	''' </summary>
	Public Function ConfirmExit() As Boolean
		Dim canExit As Boolean = True
		If Not ApplicationSettings.MasterHolidays Is Nothing Then
			If ApplicationSettings.MasterHolidays.WasModified Then

				Select Case MessageBox.Show(GetResource("SaveChangesQuestion", Nothing),GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
					Case MessageBoxResult.Yes
						' The WaitCursor lives only inside the Using block and is disposed as soon
						' as Save returns.
						Using New WaitCursor
							canExit = Save()
						End Using
					Case MessageBoxResult.No
						Using New WaitCursor
							ApplicationSettings.MasterHolidays.RejectChanges()
						End Using
					Case Else
						canExit = False
				End Select

			End If
		End If
		Return canExit
	End Function

	Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
		' While the database is unreachable, every navigation away from this page is cancelled.
		If DatabaseState.CanConnect Then
			If ConfirmExit() Then
				RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
				If Not (ApplicationSettings.MasterHolidays Is Nothing) Then RemoveHandler ApplicationSettings.MasterHolidays.CollectionChanged, AddressOf MasterHolidayListChanged
			Else
				e.Cancel = True
			End If
		Else
			e.Cancel = True
		End If
	End Sub

	Private Sub MasterHolidayListChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
		' Looks up the view model instance through the page's resources, which is the list the
		' page's bindings display.
		Dim model As ApplicationSettingsViewModel = CType(FindResource("applicationSettings"), ApplicationSettingsViewModel)
		' Only Add and Remove are relayed; Replace, Move and Reset change nothing in the view
		' model list.
		If e.Action = NotifyCollectionChangedAction.Add Then
			For Each MH In e.NewItems
				' BeginInvoke queues one call per item on the listing's dispatcher, so the view
				' model list is updated after this handler returns, not during it.
				HolidayListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), MH, model.MasterHolidays)
			Next
		ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
			For Each MH In e.OldItems
				HolidayListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf RemoveItem), MH, model.MasterHolidays)
			Next
		End If
	End Sub

	Private Sub AddItem(MH As MasterHoliday, list As ObservableCollection(Of MasterHoliday))
		' The Contains check makes the add idempotent, so an item the list already holds is not
		' duplicated.
		If Not list.Contains(MH) Then list.Add(MH)
	End Sub

	Private Sub RemoveItem(MH As MasterHoliday, list As ObservableCollection(Of MasterHoliday))
		' Removing an item the list does not hold is skipped rather than attempted.
		If list.Contains(MH) Then list.Remove(MH)
	End Sub
#End Region

#Region "Help"
	Private Sub FirmwareInformation(sender As Object, e As RoutedEventArgs)
		' Opens the given topic of the AuroraClient.chm help file through Windows Forms help, with
		' no parent control.
		System.Windows.Forms.Help.ShowHelp(Nothing, "AuroraClient.chm", System.Windows.Forms.HelpNavigator.Topic, "New_Firmware.htm")
	End Sub

#End Region


End Class
