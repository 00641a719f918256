' Code-behind for an email action editor whose DataContext is an EmailAction holding a People
' list. Users open a popup of people taken from the current principal, narrow it with a name
' search, and add or remove recipients; an add is refused when the list already holds six.
' PeopleFilter is shared state: it is reset when the popup's items control loads, takes one
' replaceable search descriptor from the text box, and gains an exclusion descriptor for each
' added person. Choosing a time zone separately locks or unlocks the during-time-zone checkbox.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class EmailActionSetup
    ''' <summary>
    ''' Filtered view behind the popup list; its descriptors build up until the items control loads
    ''' again.
    ''' </summary>
    Dim PeopleFilter As New Telerik.Windows.Controls.RadDataFilter()
    ''' <summary>
    ''' Current name search descriptor, kept so the next keystroke can remove it before adding its
    ''' replacement; it is Nothing until the first text change.
    ''' </summary>
    Dim SearchFilter As Telerik.Windows.Data.FilterDescriptor

    Private Sub DeletePersonButton_Click(sender As Object, e As RoutedEventArgs)
        ' The clicked element's DataContext is the person, named in the confirmation before being
        ' removed from the action's People.
        If HelperFunctions.ConfirmDeleteType(CType(sender.DataContext, Person).Name, CStr(ResourceTools.LocalizationExtension.GetResource("EventSetup", Nothing))) Then
            CType(DataContext, EmailAction).People.Remove(sender.DataContext)
        End If
    End Sub

    Private Sub ShowAddPeoplePopUp_Click(sender As Object, e As RoutedEventArgs) Handles ShowAddPeoplePopUp.Click
        ' With People Nothing the popup toggles with no limit check; otherwise a count of exactly
        ' six shows the localized warning, formatted with 6, instead of toggling.
        If CType(DataContext, EmailAction).People IsNot Nothing Then
            If CType(DataContext, EmailAction).People.Count = 6 Then
                Dim message As String = String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("EmailActionMaxPeopleError", Nothing)), 6)
                MessageBox.Show(message, CStr(ResourceTools.LocalizationExtension.GetResource("EmailAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                AddPeoplePopup.IsOpen = Not AddPeoplePopup.IsOpen
            End If
        Else
            AddPeoplePopup.IsOpen = Not AddPeoplePopup.IsOpen
        End If
    End Sub

    Private Sub AddPeopleItemsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles AddPeopleItemsControl.Loaded
        Dim itemsControl As ItemsControl = TryCast(sender, ItemsControl)
        Dim peopleSource As PersonList = CType(Thread.CurrentPrincipal, ValvivioPrincipal).People

        ' Candidates are the principal's people not already shown in PeopleItemsControl when the
        ' popup content loads.
        PeopleFilter.Source = peopleSource.Where(Function(x) Not PeopleItemsControl.Items.Contains(x))
        ' Clearing drops the search and exclusion descriptors left from an earlier opening, since
        ' the new source already leaves out added people.
        PeopleFilter.FilterDescriptors.Clear()
        itemsControl.ItemsSource = PeopleFilter.FilteredSource
    End Sub

    Private Sub CloseAddPeoplePopUp_Click(sender As Object, e As RoutedEventArgs) Handles CloseAddPeoplePopUp.Click
        AddPeoplePopup.IsOpen = False
    End Sub

    Private Sub PersonTextBox_Loaded(sender As Object, e As RoutedEventArgs) Handles PersonTextBox.Loaded
        CType(sender, TextBox).Clear()
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Makes the IsEnabled bindings of these three controls read their sources again, so their
    ''' enabled state is current without waiting for a change notification.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        LeftDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        ShowAddPeoplePopUp.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        PeopleItemsControl.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub PersonTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles PersonTextBox.TextChanged
        PeopleFilter.FilterDescriptors.Remove(SearchFilter)
        ' Keeps people whose Name contains the typed text; typing "ann" keeps both "Joanna" and
        ' "Hannah".
        SearchFilter = New Telerik.Windows.Data.FilterDescriptor("Name", Telerik.Windows.Data.FilterOperator.Contains, CType(e.OriginalSource, TextBox).Text)
        PeopleFilter.FilterDescriptors.Add(SearchFilter)
    End Sub

    Private Sub AddPersonButton_Click(sender As Object, e As RoutedEventArgs)
        If CType(DataContext, EmailAction).People IsNot Nothing Then
            If CType(DataContext, EmailAction).People.Count = 6 Then
                MessageBox.Show(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("EmailActionMaxPeopleError", Nothing)), 6), CStr(ResourceTools.LocalizationExtension.GetResource("EmailAction", Nothing)), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Else
                ' Nothing is added when People is Nothing, because the outer check skips this
                ' branch.
                CType(DataContext, EmailAction).People.Add(e.OriginalSource.DataContext)
                ' Hides the added person from the popup by name, so anyone with the same name is
                ' hidden too until the next load clears the descriptors.
                PeopleFilter.FilterDescriptors.Add(New Telerik.Windows.Data.FilterDescriptor("Name", Telerik.Windows.Data.FilterOperator.IsNotEqualTo, CType(e.OriginalSource.DataContext, Person).Name))
            End If
        End If
    End Sub
#Region "ComboBox_SelectionChanged"
    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If TimeZoneComboBox.SelectedItem IsNot Nothing Then
            Dim selectedTZ = TryCast(TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If selectedTZ IsNot Nothing Then
                ' Object.Equals lets a Nothing ID be compared without throwing.
                If Object.Equals(selectedTZ.ID, TimeZone.AllDay.ID) Then
                    ' The all-day zone forces the checkbox on and locks it; any other zone unlocks
                    ' it and leaves its checked state as it was.
                    If Not DuringTimeZoneCheckBox.IsChecked Then
                        DuringTimeZoneCheckBox.IsChecked = True
                    End If
                    DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    DuringTimeZoneCheckBox.IsEnabled = True
                End If
            End If
        End If
    End Sub
#End Region
End Class
