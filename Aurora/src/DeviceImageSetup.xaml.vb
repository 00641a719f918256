Imports System.Windows.Controls.Primitives
Imports System.Windows.Resources
Imports Telerik.Windows.Controls

Public Class DeviceImageSetup : Implements IAuroraSetupControl

	Private _pageManager As New AuroraSetupPageManager With {
		.Owner = Me
	}
	Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
		Get
			Return Me._pageManager
		End Get
	End Property

	Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
		' DataContext is set before SelectedItem, because selecting the site raises
		' SitesListing_SelectionChanged.
		DataContext = New SiteViewModel(site)
		SitesListing.SelectedItem = site
	End Sub
	''' <summary>
	''' Capture DeviceImageSetupUserControl's load so we can set the binding for visibility with input focus
	''' </summary>
	Private Sub DeviceImageSetup_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
		UpdatePermissionBindings()
		'Force focus to the first input so the user can tab from there
		ACUComboBox.Focus()
	End Sub
	''' <summary>
	''' This forwards to the shared page manager.
	''' </summary>
	Protected Friend Sub SitesListing_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
		'This way we ensure that if SitesListing_SelectionChanged is called both here and in AuroraSetupMainWindow it only gets called once
		Me._pageManager.SitesListing_SelectionChanged(sender, e)
	End Sub

	''' <summary>
	''' Fix bindings for permissions to use IsInRole, to avoid infinite loops
	''' </summary>
	Private Sub UpdatePermissionBindings()

		' If the principal is not a ValvivioPrincipal, nothing here runs and every tab keeps the
		' visibility it already has.
		Dim userRoles = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)

		If userRoles IsNot Nothing Then

			'Original Bindings using "IsInRole(...)" were causing infinite loop between setup OpenGrids and setup window
			'for any user that didn't have rights to any of those grids.
			'Lets create some crazy logic statements here....
			'If the user has none of the rights to the main grid, show only the gateway device image tab, if the user has the rights to view any IOCBs show the
			'full ACU device image tab, if the user has some of the same rights as IOBDs, show the tab but disable the IOCB grid

			If Not userRoles.IsInRole("View-Doors") AndAlso Not userRoles.IsInRole("View-AuxiliaryOutputs") AndAlso Not userRoles.IsInRole("View-Inputs") AndAlso Not userRoles.IsInRole("View-IOCBs") Then
				' The ACU tab and its group box are collapsed only when the user holds none of the
				' four view rights; Readers is not among them.
				ACUTab.Visibility = Visibility.Collapsed
				ACUGroupBox.Visibility = Visibility.Collapsed
			Else
				ACUTab.Visibility = Visibility.Visible
				ACUGroupBox.Visibility = Visibility.Visible
			End If


			' These two calls, and those for the elevator, video and intrusion tabs below, need a
			' Visibility binding on the element; without one GetBindingExpression returns Nothing,
			' unlike the four tabs checked with IsNot Nothing.
			DoorsTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			ReadersTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			If AuxiliaryOutputsTabItem.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
				AuxiliaryOutputsTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			End If
			If InputsTabItem.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
				InputsTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			End If
			If IOCBInputsTabItem.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
				IOCBInputsTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			End If
			If IOCBOutputsTabItem.GetBindingExpression(VisibilityProperty) IsNot Nothing Then
				IOCBOutputsTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			End If

			ElevatorTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
			ElevatorReadersTabItem.GetBindingExpression(VisibilityProperty).UpdateTarget()
			VideoDeviceTab.GetBindingExpression(VisibilityProperty).UpdateTarget()
			IntrusionTab.GetBindingExpression(VisibilityProperty).UpdateTarget()

		End If

	End Sub


	Private Sub AddButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
		' The connection is checked up front, and a connection lost later is still caught below.
		If Not DAL.DatabaseState.CanConnect Then
			MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionAddFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)

			Exit Sub
		End If
		Try
			'Check permissions
			If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-DeviceImages") Then
				MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToAdd"), ResourceTools.GetResource("DeviceImage")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
				Exit Sub
			End If
			Dim device As Device = TryCast(DirectCast(sender, FrameworkElement).DataContext, Device)
			Dim parentPanel = TryCast(device.Parent, Panel)
			' A device whose panel was deleted gets no image; the site's panel list is refreshed
			' instead so the stale devices drop out.
			If parentPanel IsNot Nothing AndAlso parentPanel.IsDeleted Then
				Dim title = ResourceTools.GetResource("ItemDeleted")
				Dim message = ResourceTools.GetResource("DevicesDeleted")
				MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Information)
				'deleted Panel, refresh
				CType(parentPanel.Parent, Site).Panels.Refresh(False, True)

				Exit Sub
			End If

			'We are using the ImageEditorUserControl to handle taking images from webcam
			'and also to handle loading an image from the disk (future), 
			'In order to get it built as a window we are creating a new ValvivioDialogWindow.
			Dim view As New ImageEditorUI With {.DataContext = DirectCast(sender, FrameworkElement).DataContext}

			Dim window As New ValvivioDialogWindow
			window.Content = view
			window.ResizeMode = ResizeMode.NoResize
			window.Title = ResourceTools.GetResource("ImageEditor")
			window.WindowStartupLocation = WindowStartupLocation.CenterScreen
			window.ShowDialog()
		Catch connectionLostException As ValvivioDatabaseConnectionLostException
			MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionAddFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

	Private Sub DeleteButton_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
		If Not DAL.DatabaseState.CanConnect Then
			MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionDeleteFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)

			Exit Sub
		End If
		Try
			Dim device = CType(DirectCast(sender, System.Windows.Controls.Button).DataContext, Device)
			' Removal only happens when a photo exists and the user confirms; clearing Photo is
			' the whole delete.
			If device.Photo IsNot Nothing Then
				If HelperFunctions.ConfirmInstantDelete(ResourceTools.GetResource("DeviceImage"), device.Name, Title) Then
					device.Photo = Nothing
				End If
			End If
		Catch securityException As Security.SecurityException
			MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToDelete"), ResourceTools.GetResource("DeviceImage")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
		Catch connectionLostException As ValvivioDatabaseConnectionLostException
			MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionDeleteFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			Dim title As String = ResourceTools.GetResource("SaveError") 'Save Error
			'Get error message
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(title, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
		End Try

	End Sub

	''' <summary>
	''' This always allows leaving the page without a prompt.
	''' </summary>
	Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit

		Return True

	End Function

	''' <summary>
	''' Images are saved as they are added or deleted, so nothing is left to save here.
	''' </summary>
	Public Function Save() As Boolean Implements IAuroraSetupControl.Save

		Return True

	End Function

	Public Sub Refresh() Implements IAuroraSetupControl.Refresh

		' Initialize must have run first so DataContext holds a SiteViewModel.
		Dim site As Site = CType(DataContext, SiteViewModel).Site

		site.Banks.Refresh(False)
		site.RefreshPanels()
		site.DoorGroups.Refresh(False, Nothing)
		site.VideoDevices.Refresh(False)
		' Gateways are application-wide rather than per site, and may not be loaded.
		If ApplicationSettings.Gateways IsNot Nothing Then
			ApplicationSettings.Gateways.Refresh(False)
		End If

	End Sub

End Class
