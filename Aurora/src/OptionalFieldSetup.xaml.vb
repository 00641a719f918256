' Lets the user add, delete, validate and save two lists of optional fields, common and site, each
' shown in its own grid. On load the page subscribes to change events on both shared lists and to
' navigation, and it reloads the lists when the database can be reached. Each list change is
' copied onto the matching view-model list through the grid's dispatcher. Save validates both
' lists before writing them and handles concurrency conflicts by retrying. Leaving the page runs
' ConfirmExit, and the subscriptions are removed only when navigation is allowed to go ahead.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Navigation
Imports Valvivio.HelperClasses
Imports Valvivio.ResourceTools


Partial Public Class OptionalFieldSetup
	Inherits Page

	''' <summary>
	''' Dispatcher.BeginInvoke needs a delegate type. Both delegates match the signatures of AddItem
	''' and RemoveItem, so either type can wrap either method.
	''' </summary>
	Private Delegate Sub AddItemDelegate(optField As OptionalField, list As ObservableCollection(Of OptionalField))
	Private Delegate Sub RemoveItemDelegate(optField As OptionalField, list As ObservableCollection(Of OptionalField))

	''' <summary>
	''' These handlers are kept in fields so that RemoveHandler on navigation detaches the same
	''' delegate instances that the Loaded handler attached.
	''' </summary>
	Private ReadOnly _commonListChangedHandler As NotifyCollectionChangedEventHandler = AddressOf CommonOptionalFieldsListChanged
	Private ReadOnly _siteListChangedHandler As NotifyCollectionChangedEventHandler = AddressOf SiteOptionalFieldsListChanged

	Public Sub New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' The steps run in this order: subscribe to the lists and to navigation, refresh the
	''' permission bindings, focus the add button, then reload the lists. The reload is skipped, and
	''' an error is shown, when the database cannot be reached.
	''' </summary>
	Private Sub OptionalFieldSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		' Each subscription is skipped when its list is Nothing. The cast expects the list to be
		' an MTObservableCollection of OptionalField.
		If ApplicationSettings.CommonOptionalFields IsNot Nothing Then AddHandler CType(ApplicationSettings.CommonOptionalFields, MTObservableCollection(Of OptionalField)).CollectionChanged, _commonListChangedHandler
		If ApplicationSettings.SiteOptionalFields IsNot Nothing Then AddHandler CType(ApplicationSettings.SiteOptionalFields, MTObservableCollection(Of OptionalField)).CollectionChanged, _siteListChangedHandler

		AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

		'Add permission bindings
		Call UpdatePermissionBindings()

		AddCommonOptionalFieldButton.Focus()

		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
		Else
			If ApplicationSettings.CommonOptionalFields IsNot Nothing Then ApplicationSettings.CommonOptionalFields.Refresh(False)
			If ApplicationSettings.SiteOptionalFields IsNot Nothing Then ApplicationSettings.SiteOptionalFields.Refresh(False)
		End If

	End Sub

	''' <summary>
	''' Forces permission-driven bindings to read their sources again: add-button visibility,
	''' delete-column visibility and each row's enabled state, first for the common grid and then
	''' for the site grid.
	''' </summary>
	Private Sub UpdatePermissionBindings()

		'Add bindings to force an update
		AddCommonOptionalFieldButton.GetBindingExpression(Button.VisibilityProperty).UpdateTarget()
		DeleteCommonOptionalFieldsColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

		Dim rows As IEnumerable
		rows = TryCast(CommonOptionalFields.ItemsSource, IEnumerable)
		If rows IsNot Nothing Then

			For Each item As Object In rows

				' ContainerFromItem returns Nothing for items that have no generated row, such as
				' rows scrolled out of view. Those items are skipped and pick up their state when
				' the grid creates their rows.
				Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(CommonOptionalFields.ItemContainerGenerator.ContainerFromItem(item), Telerik.Windows.Controls.GridView.GridViewRow)
				If row IsNot Nothing Then
					row.GetBindingExpression(GridViewRowPresenter.IsEnabledProperty).UpdateTarget()
				End If

			Next

		End If


		'Add bindings to force an update
		AddSiteOptionalFieldButton.GetBindingExpression(Button.VisibilityProperty).UpdateTarget()
		DeleteSiteOptionalFieldsColumn.GetBindingExpression(Telerik.Windows.Controls.GridViewColumn.IsVisibleProperty).UpdateTarget()

		rows = TryCast(SiteOptionalFields.ItemsSource, IEnumerable)
		If rows IsNot Nothing Then

			For Each item As Object In rows

				Dim row As Telerik.Windows.Controls.GridView.GridViewRow = TryCast(SiteOptionalFields.ItemContainerGenerator.ContainerFromItem(item), Telerik.Windows.Controls.GridView.GridViewRow)
				If row IsNot Nothing Then
					row.GetBindingExpression(GridViewRowPresenter.IsEnabledProperty).UpdateTarget()
				End If

			Next

		End If

	End Sub

	''' <summary>
	''' Checks the connection first so that a lost database produces a clear message before Create
	''' is tried. A permission failure, a lost connection and any other error each get their own
	''' message, and only the last case is logged.
	''' </summary>
	Private Sub AddCommonOptionalFieldButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AddCommonOptionalFieldButton.Click
		'Check the connection
		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Try
			ApplicationSettings.CommonOptionalFields.Create()
		Catch se As Security.SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), GetResource("OptionalField")), GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim msg = GetResource("AddError")
			' The log entry has the label, the exception text and the stack trace, each separated
			' by a newline.
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(msg, GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
		End Try

	End Sub

	''' <summary>
	''' Wired from the grid's delete column. The sender's DataContext is the OptionalField of the
	''' row whose button was clicked.
	''' </summary>
	Private Sub DeleteCommonOptionalField_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		'Check the connection
		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Dim title = GetResource("CommonOptionalFields")

		Try

			'Get the datagrid row containing the optional field
			Dim optField As OptionalField = CType(sender.DataContext, OptionalField)

			' A row with no OptionalField behind it is ignored without a message.
			If optField Is Nothing Then Return

			If HelperFunctions.ConfirmDelete(Utils.GetResource("OptionalField"), optField.Name, title, True) Then

				' A field that is assigned needs a second Yes/No confirmation whose default is No.
				' Closing that dialog or choosing No keeps the field.
				If optField.IsAssigned Then

					Dim result = MessageBox.Show(String.Format(GetResource("ConfirmAssignedOptionalFieldDeletion"), optField.Name), title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)

					If result = MessageBoxResult.Yes Then ApplicationSettings.CommonOptionalFields.Remove(optField)

				Else

					'Unassigned field, just delete it
					ApplicationSettings.CommonOptionalFields.Remove(optField)

				End If

			End If

		Catch se As Security.SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("OptionalField")), title, MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim msg = GetResource("DeleteError")
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(msg, title, MessageBoxButton.OK, MessageBoxImage.Error)
		End Try

	End Sub

	''' <summary>
	''' Copies additions and removals on the shared common list into the view model's
	''' CommonOptionalFields. Any other action, such as Replace, Move or Reset, is not copied.
	''' </summary>
	Private Sub CommonOptionalFieldsListChanged(sender As OptionalFieldList, e As NotifyCollectionChangedEventArgs)

		' The view model is taken from the page resource named applicationSettings, which is the
		' object the grids bind to.
		Dim settings = CType(FindResource("applicationSettings"), ApplicationSettingsViewModel)

		If e.Action = NotifyCollectionChangedAction.Add Then

			For Each item In e.NewItems

				' BeginInvoke queues the change on the dispatcher's thread, so the bound
				' collection changes there no matter which thread raised the event. Items are
				' copied one call per item, in the event's order.
				SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), item, settings.CommonOptionalFields)

			Next

		ElseIf e.Action = NotifyCollectionChangedAction.Remove Then

			For Each item In e.OldItems

				' RemoveItem is wrapped in AddItemDelegate, which is valid because both methods
				' share the same signature.
				SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf RemoveItem), item, settings.CommonOptionalFields)

			Next

		End If

	End Sub

	''' <summary>
	''' Mirrors AddCommonOptionalFieldButton_Click for the site list: connection check, Create, then
	''' the same message for each exception type.
	''' </summary>
	Private Sub AddSiteOptionalFieldButton_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles AddSiteOptionalFieldButton.Click
		'Check the connection
		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Try
			ApplicationSettings.SiteOptionalFields.Create()
		Catch se As Security.SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermissionToAdd"), GetResource("OptionalField")), GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionAddFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim msg = GetResource("AddError")
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(msg, GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
		End Try

	End Sub

	''' <summary>
	''' Mirrors DeleteCommonOptionalField_Click for the site list, including the extra confirmation
	''' when the field is assigned.
	''' </summary>
	Private Sub DeleteSiteOptionalField_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
		'Check the connection
		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return
		End If

		Dim title = GetResource("SiteOptionalFields")

		Try

			'Get the datagrid row containing the optional field
			Dim optField As OptionalField = CType(sender.DataContext, OptionalField)

			If optField Is Nothing Then Return

			If HelperFunctions.ConfirmDelete(Utils.GetResource("OptionalField"), optField.Name, title, True) Then

				If optField.IsAssigned Then

					Dim result = MessageBox.Show(String.Format(GetResource("ConfirmAssignedOptionalFieldDeletion"), optField.Name), title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)

					If result = MessageBoxResult.Yes Then ApplicationSettings.SiteOptionalFields.Remove(optField)

				Else

					'Unassigned field, just delete it
					ApplicationSettings.SiteOptionalFields.Remove(optField)

				End If

			End If

		Catch se As Security.SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermissionToDelete"), Utils.GetResource("OptionalField")), title, MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As ValvivioDatabaseConnectionLostException
			MessageBox.Show(GetResource("DatabaseConnectionDeleteFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim msg = GetResource("DeleteError")
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(msg, title, MessageBoxButton.OK, MessageBoxImage.Error)
		End Try

	End Sub

	''' <summary>
	''' Copies additions and removals on the shared site list into the view model's
	''' SiteOptionalFields, and ignores all other actions.
	''' </summary>
	Private Sub SiteOptionalFieldsListChanged(sender As OptionalFieldList, e As NotifyCollectionChangedEventArgs)

		Dim settings = CType(FindResource("applicationSettings"), ApplicationSettingsViewModel)

		If e.Action = NotifyCollectionChangedAction.Add Then

			For Each item In e.NewItems

				SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), item, settings.SiteOptionalFields)

			Next

		ElseIf e.Action = NotifyCollectionChangedAction.Remove Then

			For Each item In e.OldItems

				SiteOptionalFields.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf RemoveItem), item, settings.SiteOptionalFields)

			Next

		End If

	End Sub

	''' <summary>
	''' The Contains check makes the call idempotent, so the same field delivered twice is added
	''' only once.
	''' </summary>
	Private Sub AddItem(optField As OptionalField, list As ObservableCollection(Of OptionalField))
		If Not list.Contains(optField) Then
			list.Add(optField)
		End If
	End Sub

	''' <summary>
	''' Removing a field that is no longer present does nothing.
	''' </summary>
	Private Sub RemoveItem(optField As OptionalField, list As ObservableCollection(Of OptionalField))
		If list.Contains(optField) Then
			list.Remove(optField)
		End If
	End Sub

	''' <summary>
	''' Returns True only when the lists were written. Each failure path shows a message and returns
	''' False, except the concurrency path, whose result comes from the retry.
	''' </summary>
	Public Function Save() As Boolean
		Dim bSuccess As Boolean = False
		' The user must hold both roles, Master and Edit-OptionalFields. Missing either one stops
		' the save before any database access.
		If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-OptionalFields") Then
			MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), GetResource("OptionalField")), GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return bSuccess
		End If

		'Check the connection
		If Not DAL.DbExtensions.DatabaseState.CanConnect Then
			MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Return bSuccess
		End If

		'Get any errors
		Dim validationErrors As New List(Of String)
		Dim invalidProperties As New List(Of ValvivioValidationError)
		' Or does not short-circuit, so all three validations always run and every invalid
		' property from both lists goes into invalidProperties before the report is built.
		If (Not Root.IsValid(validationErrors)) _
		Or ApplicationSettings.CommonOptionalFields.Validate(invalidProperties) = False _
		Or ApplicationSettings.SiteOptionalFields.Validate(invalidProperties) = False Then
			Root.RevalidateBindings(invalidProperties)

			For Each kve In invalidProperties
				Dim msg As String
				' The Name value is read only when the instance's type declares a Name property
				' and that value is not blank. Otherwise the message is prefixed with the type
				' name.
				If kve.Instance.GetType.GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(kve.Instance.Name) Then
					msg = String.Format("{0}: {1}", kve.Instance.Name, kve.ErrorMessage)
				Else
					msg = String.Format("{0}: {1}", kve.Instance.GetType.Name, kve.ErrorMessage)
				End If

				' Identical messages, for example the same error on one object reported by both
				' lists, appear only once in the dialog.
				If Not validationErrors.Contains(msg) Then validationErrors.Add(msg)

				' Both grids are switched to the Default validation mode while errors are pending.
				' A successful save puts them back to InEditMode.
				SiteOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.Default
				CommonOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.Default

			Next

			Dim sb As New System.Text.StringBuilder()
			For Each message In validationErrors
				sb.AppendLine(message)
			Next
			MessageBox.Show(sb.ToString, GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
		Else
			Try

				' The grids return to InEditMode and bSuccess is set only after SaveOptionalFields
				' returns without an exception.
				ApplicationSettings.SaveOptionalFields()
				SiteOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.InEditMode
				CommonOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.InEditMode
				bSuccess = True
			Catch ex As ValvivioValidationException
				' Errors raised while saving are pushed back into the bindings, as in the pre-save
				' path, so the grids can mark the fields at fault.
				Root.RevalidateBindings(ex.InvalidPropertyErrors)
				SiteOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.Default
				CommonOptionalFields.ValidatesOnDataErrors = Telerik.Windows.Controls.GridViewValidationMode.Default
				MessageBox.Show(ex.Message, GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
			Catch se As Security.SecurityException
				MessageBox.Show(String.Format(GetResource("NoPermissionToEdit"), GetResource("OptionalField")), GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As ValvivioConcurrencyException
				Dim concurrencyTitle = GetResource("ConcurrencyExceptionTitle")
				Dim concurrencyMessage = GetResource("ConcurrencyExceptionMessage")
				' No refreshes both lists with False and the save reports failure. Yes refreshes
				' them with True and calls Save again, and that call's result becomes this call's
				' result, so a repeated conflict asks again.
				Dim result = MessageBox.Show(concurrencyMessage, concurrencyTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
				If result = MessageBoxResult.No Then
					ApplicationSettings.CommonOptionalFields.Refresh(False)
					ApplicationSettings.SiteOptionalFields.Refresh(False)
				Else
					ApplicationSettings.CommonOptionalFields.Refresh(True)
					ApplicationSettings.SiteOptionalFields.Refresh(True)
					bSuccess = Save()
				End If
			Catch ex As ValvivioDatabaseConnectionLostException
				MessageBox.Show(GetResource("DatabaseConnectionSaveFail"), GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
			Catch ex As Exception
				Dim msg = GetResource("SaveError")
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
				MessageBox.Show(msg, GetResource("OptionalField"), MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
		End If
		Return bSuccess
	End Function


	''' <summary>
	''' Returns True when leaving is allowed. When either list is Nothing, or neither list was
	''' modified, it returns True without asking.
	''' </summary>
	Public Function ConfirmExit() As Boolean
		Dim saved As Boolean = True

		If ApplicationSettings.CommonOptionalFields IsNot Nothing And ApplicationSettings.SiteOptionalFields IsNot Nothing Then
			If ApplicationSettings.CommonOptionalFields.WasModified Or ApplicationSettings.SiteOptionalFields.WasModified Then
				Dim result As MessageBoxResult = MessageBox.Show(GetResource("SaveChangesQuestion"), GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
				' Yes returns the outcome of Save. No rejects pending changes on both lists and
				' allows the exit. Cancel or closing the dialog blocks it.
				If result = MessageBoxResult.Yes Then
					Using New WaitCursor
						saved = Save()
					End Using
				ElseIf result = MessageBoxResult.No Then
					Using New WaitCursor
						ApplicationSettings.CommonOptionalFields.RejectChanges()
						ApplicationSettings.SiteOptionalFields.RejectChanges()
					End Using
				Else
					saved = False
				End If
			End If
		End If

		Return saved
	End Function

	''' <summary>
	''' Runs on each navigation away from the page. Navigation is cancelled when the database cannot
	''' be reached or when ConfirmExit returns False.
	''' </summary>
	Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
		If DAL.DbExtensions.DatabaseState.CanConnect Then
			If ConfirmExit() Then
				' The handlers are detached only once navigation is allowed, so a cancelled
				' navigation keeps the page subscribed and asks again next time.
				RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
				If ApplicationSettings.CommonOptionalFields IsNot Nothing Then RemoveHandler CType(ApplicationSettings.CommonOptionalFields, MTObservableCollection(Of OptionalField)).CollectionChanged, _commonListChangedHandler
				If ApplicationSettings.SiteOptionalFields IsNot Nothing Then RemoveHandler CType(ApplicationSettings.SiteOptionalFields, MTObservableCollection(Of OptionalField)).CollectionChanged, _siteListChangedHandler
			Else
				e.Cancel = True
			End If
		Else
			MessageBox.Show(GetResource("NavigationCancelledDBConnection"))       'This message needs to be shown because confirm exit checks the database and this will inhibit the exit if there is a db change.
			e.Cancel = True
		End If
	End Sub

	''' <summary>
	''' Reloads both lists with Refresh(True), skipping a list that is Nothing. This differs from
	''' the Refresh(False) used on load.
	''' </summary>
	Public Sub Refresh()
		If ApplicationSettings.CommonOptionalFields IsNot Nothing Then ApplicationSettings.CommonOptionalFields.Refresh(True)
		If ApplicationSettings.SiteOptionalFields IsNot Nothing Then ApplicationSettings.SiteOptionalFields.Refresh(True)
	End Sub

End Class
