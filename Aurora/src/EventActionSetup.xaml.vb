' Code-behind for a view that adds and deletes event actions in the action collection of the
' TransactionSettings held in DataContext. Picking a type in AddActionComboBox creates and selects
' a new action, with Map and CameraPreset needing at least one map or video device on the parent
' Site. Each list item's delete button removes its action after confirmation. TypeCheckConverter
' lets bindings test an item's runtime type by name.
Option Strict On
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Public Class EventActionSetup
		Private Sub EventActionSetup_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
			UpdatePermissionBindings()
			AddActionComboBox.Focus()
		End Sub

		''' <summary>
		''' Forces the IsEnabled bindings on the combo and on each generated item's DeleteButton to
		''' re-read their sources; items with no generated container yet are skipped.
		''' </summary>
		Private Sub UpdatePermissionBindings()
			AddActionComboBox.GetBindingExpression(IsEnabledProperty).UpdateTarget()
			For Each o As Object In ActionListBox.Items
				Dim li As ListBoxItem = CType(ActionListBox.ItemContainerGenerator.ContainerFromItem(o), ListBoxItem)
				If li IsNot Nothing Then
					Dim deleteButton As Button = HelperFunctions.FindChildByName(Of Button)(li, "DeleteButton")
					If deleteButton IsNot Nothing Then
						deleteButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
					End If
				End If
			Next
		End Sub
		Private Sub AddActionComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles AddActionComboBox.SelectionChanged
			Dim EventAction As EventAction = Nothing
			' Index 0 is a placeholder, so entry n maps to enum value n-1: index 1 gives 0, while
			' index 0 gives -1 and no selection gives -2, both ignored.
			Dim iType As Enums.EventActionType = CType(AddActionComboBox.SelectedIndex - 1, Enums.EventActionType)
			If iType >= 0 Then
				Dim settings As TransactionSettings = CType(DataContext, TransactionSettings)
				If settings IsNot Nothing AndAlso settings.Actions IsNot Nothing Then
					Select Case iType
						Case Enums.EventActionType.Email, Enums.EventActionType.Command
							EventAction = settings.Actions.Create(iType)
						Case Enums.EventActionType.Map
							' The parent must be a Site; with no maps a warning is shown and
							' EventAction stays Nothing.
							If CType(settings.Parent, Site).Maps.Count = 0 Then
								MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("NoActiveMaps", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("MapAction", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Exclamation)
							Else
								EventAction = settings.Actions.Create(iType)
							End If
						Case Enums.EventActionType.CameraPreset
							If CType(settings.Parent, Site).VideoDevices.Count = 0 Then
								MessageBox.Show(CType(ResourceTools.LocalizationExtension.GetResource("NoVideoDevicesOnSite", Nothing), String), CType(ResourceTools.LocalizationExtension.GetResource("VideoAction", Nothing), String), MessageBoxButton.OK, MessageBoxImage.Exclamation)
							Else
								EventAction = settings.Actions.Create(iType)
							End If
					End Select
					' When nothing was created this sets Nothing, clearing the selection.
					ActionListBox.SelectedItem = EventAction
				End If
			End If
			' Returning to the placeholder lets the same type be picked again; the
			' SelectionChanged this raises has index -1 and is ignored.
			AddActionComboBox.SelectedIndex = 0
		End Sub

		Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
			Dim action As EventAction = CType(CType(sender, Button).DataContext, EventAction)
			If action IsNot Nothing Then
				Dim strDisplayType As String = String.Empty
				' The runtime type picks the localized name shown in the confirmation; any other
				' type leaves it empty.
				Select Case action.GetType()
					Case GetType(EmailAction)
						strDisplayType = CType(ResourceTools.LocalizationExtension.GetResource("EmailAction", Nothing), String)
					Case GetType(CommandAction)
						strDisplayType = CType(ResourceTools.LocalizationExtension.GetResource("CommandAction", Nothing), String)
					Case GetType(MapAction)
						strDisplayType = CType(ResourceTools.LocalizationExtension.GetResource("MapAction", Nothing), String)
					Case GetType(VideoAction)
						strDisplayType = CType(ResourceTools.LocalizationExtension.GetResource("VideoAction", Nothing), String)
				End Select
				If HelperFunctions.ConfirmDeleteType(strDisplayType, CType(ResourceTools.LocalizationExtension.GetResource("EventSetup", Nothing), String)) Then
					Dim settings As TransactionSettings = CType(DataContext, TransactionSettings)
					If settings IsNot Nothing Then
						settings.Actions.Remove(action)
					End If
				End If
			End If
		End Sub
	End Class
	Friend Class TypeCheckConverter
		Implements IValueConverter
		''' <summary>
		''' An EmailAction value with parameter "emailaction" gives True, since the compare ignores
		''' case; a null value or parameter gives False.
		''' </summary>
		Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.Convert
			If (value IsNot Nothing) AndAlso (parameter IsNot Nothing) AndAlso
				(String.Compare(value.GetType.Name, CType(parameter, String), True) = 0) Then
				Return True
			End If
			Return False
		End Function
		''' <summary>
		''' One-way only; binding back throws.
		''' </summary>
		Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As Globalization.CultureInfo) As Object Implements IValueConverter.ConvertBack
			Throw New NotImplementedException
		End Function 'ConvertBack
	End Class
