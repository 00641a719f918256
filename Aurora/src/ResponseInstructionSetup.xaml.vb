' Code-behind for a WPF panel that edits a ResponseInstruction held in DataContext: the contacts
' picked from the site's employees, the optional fields chosen for each contact, and a grid of
' emergency contacts. Loading or swapping the DataContext runs GetContacts, which rebuilds the
' option list from the common and site optional fields and fills the people grid. Picking a person
' or clicking an existing contact runs LoadOptionalFields, which opens the detail view. Grid
' selection changes then edit that contact directly. OK keeps the result, and Cancel restores the
' snapshot. The fields contact, inEditMode and originalOptionalFields carry that edit between
' handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Interaction logic for ResponseInstructionSetup.xaml
''' </summary>
Partial Public Class ResponseInstructionSetup

#Region "Fields"
    Private newDetails As New List(Of String)
    ''' <summary>
    ''' Contact being edited in the detail view, or Nothing when no edit is open; while Nothing,
    ''' OptionalFieldGridView_SelectionChanged ignores selection events.
    ''' </summary>
    Private contact As Contact
    ''' <summary>
    ''' True when an existing contact was opened from the list; OK then keeps the live changes
    ''' instead of adding the contact to the instruction.
    ''' </summary>
    Private inEditMode As Boolean
    ''' <summary>
    ''' Snapshot of the edited contact's fields, taken from the option list at load time, which
    ''' Cancel uses to undo selection changes.
    ''' </summary>
    Private originalOptionalFields As New List(Of OptionalField)
    ''' <summary>
    ''' Options shown in OptionalFieldGridView: common fields plus the current site's fields, kept
    ''' in step by OptionalFieldsCollectionChanged.
    ''' </summary>
    Private _optionalFieldOptions As New ObjectModel.ObservableCollection(Of Object)
    ''' <summary>
    ''' Site whose OptionalFields change event is subscribed, kept so that the handler can be
    ''' detached when another site is loaded.
    ''' </summary>
    Private optionalFieldsSite As Site
#End Region


#Region "Properties"
    ''' <summary>
    ''' When the list is empty it is replaced by a copy of the common fields; removing the handler
    ''' before adding it keeps repeated reads from stacking subscriptions.
    ''' </summary>
    Public ReadOnly Property OptionalFieldOptions() As ObjectModel.ObservableCollection(Of Object)
        Get
            If _optionalFieldOptions.Count = 0 Then
                _optionalFieldOptions = New ObjectModel.ObservableCollection(Of Object)(ApplicationSettings.CommonOptionalFields)
                RemoveHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
                AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
            End If
            Return _optionalFieldOptions
        End Get
    End Property
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Subscribing here lets fields added to or removed from the shared site and common collections
    ''' reach the option list.
    ''' </summary>
    Public Sub New()
        ' Required to initialize variables
        InitializeComponent()
        AddHandler ApplicationSettings.SiteOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        AddHandler ApplicationSettings.CommonOptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Bindings are refreshed before the data loads, so enablement reflects the current sources
    ''' when the panel appears.
    ''' </summary>
    Private Sub ResponseInstructionSetup_Loaded(sender As Object, e As Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
        GetContacts()
    End Sub
    ''' <summary>
    ''' UpdateTarget makes each IsEnabled binding re-read its source now, without waiting for a
    ''' change notification.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        InstructionsDockPanel.GetBindingExpression(System.Windows.Controls.DockPanel.IsEnabledProperty).UpdateTarget()
        LocationDockPanel.GetBindingExpression(System.Windows.Controls.DockPanel.IsEnabledProperty).UpdateTarget()
        AddContactButton.GetBindingExpression(System.Windows.Controls.Button.IsEnabledProperty).UpdateTarget()
        ContactsItemsControl.GetBindingExpression(ItemsControl.IsEnabledProperty).UpdateTarget()
        AddEmergencyContactButton.GetBindingExpression(System.Windows.Controls.Button.IsEnabledProperty).UpdateTarget()
        Dim items As IEnumerable = TryCast(EmergencyContactsGridView.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each contact As Object In items
                ' Only realized rows have containers; items with no row yet give Nothing and are
                ' skipped.
                Dim row As GridViewRow = TryCast(EmergencyContactsGridView.ItemContainerGenerator.ContainerFromItem(contact), GridViewRow)
                If row IsNot Nothing Then row.GetBindingExpression(Windows.UIElement.IsEnabledProperty).UpdateTarget()
            Next
        End If
        MapGrid.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub
    Private Sub GetContacts()

        ' Anything other than a ResponseInstruction leaves the panel as it is.
        If Me.DataContext Is Nothing OrElse Not TypeOf Me.DataContext Is ResponseInstruction Then Return

        ' The site is found by walking up the chain ResponseInstruction, then TransactionSettings,
        ' then Site.
        Dim site = DirectCast(TryCast(TryCast(Me.DataContext, ResponseInstruction).Parent, TransactionSettings).Parent, Site)

        If site Is Nothing Then Return

        ' Add both the site fields and the common fields
        _optionalFieldOptions.Clear()
        _optionalFieldOptions.AddRange(ApplicationSettings.CommonOptionalFields)
        _optionalFieldOptions.AddRange(site.OptionalFields)

        ' The subscription moves from the previous site to this one; reloading the same site
        ' removes and re-adds it, leaving exactly one.
        If optionalFieldsSite IsNot Nothing Then RemoveHandler optionalFieldsSite.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        AddHandler site.OptionalFields.CollectionChanged, AddressOf OptionalFieldsCollectionChanged
        optionalFieldsSite = site

        Dim ids As New List(Of Guid)
        ids.Add(site.ID)

        ' Candidates are employees of this site only. The current principal must be a
        ' ValvivioPrincipal.
        Dim resultsList As IEnumerable(Of Person) = DirectCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.GetPeople(New PersonSearchCriteria(True) With {.SiteIDs = ids, .AnyEmployeePersonType = True})
        PeopleGrid.ItemsSource = resultsList

        ' With no employees to pick, the add button is hidden and the empty-state text is shown;
        ' otherwise the text shows only when the instruction has no contacts yet.
        If resultsList.Count = 0 Then
            AddContactButton.Visibility = Visibility.Collapsed
            NoContactsText.Visibility = Visibility.Visible
        Else
            ShowContacts()
            AddContactButton.Visibility = Visibility.Visible
            If (TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0) Then
                NoContactsText.Visibility = Visibility.Visible
            Else
                NoContactsText.Visibility = Visibility.Collapsed
            End If
        End If

    End Sub

    Private Sub ResponseInstructionSetup_DataContextChanged(sender As Object, e As Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        GetContacts()
    End Sub

    ''' <summary>
    ''' Merges add and remove notifications from any subscribed collection into the option list.
    ''' Contains keeps a field that arrives twice from being listed twice. Other actions, such as
    ''' Reset, are ignored.
    ''' </summary>
    Private Sub OptionalFieldsCollectionChanged(sender As Object, e As Collections.Specialized.NotifyCollectionChangedEventArgs)
        Select Case e.Action
            Case Collections.Specialized.NotifyCollectionChangedAction.Add
                If e.NewItems.Count > 0 Then
                    For Each item In e.NewItems
                        If Not _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Add(item)
                        End If
                    Next
                End If
            Case Collections.Specialized.NotifyCollectionChangedAction.Remove
                If e.OldItems.Count > 0 Then
                    For Each item In e.OldItems
                        If _optionalFieldOptions.Contains(item) Then
                            _optionalFieldOptions.Remove(item)
                        End If
                    Next
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Switches to the person picker; the new contact is created later, in AddPersonButton_Click.
    ''' </summary>
    Private Sub AddContactButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles AddContactButton.Click
        HideContacts()
        NoContactsText.Visibility = Visibility.Collapsed
    End Sub

    Private Sub DeleteContactButton_Click(sender As Object, e As Windows.RoutedEventArgs)

        Dim contact As Contact = TryCast(DirectCast(sender, Button).DataContext, Contact)

        If contact IsNot Nothing Then

            Dim ri As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

            If ri IsNot Nothing Then
                ' Removal happens only if the user confirms; the empty-state check below runs
                ' either way.
                If HelperFunctions.ConfirmDelete(Utils.GetResource("Contact"), contact.Person.Name, Nothing, True) Then
                    ri.Contacts.Remove(contact)
                End If
            End If
        End If

        If (TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0) Then
            NoContactsText.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Opening an existing contact sets edit mode first, so OK will not add it to the instruction a
    ''' second time.
    ''' </summary>
    Private Sub ContactList_MouseLeftButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs)

        Dim contact As Contact = TryCast(DirectCast(sender, Border).DataContext, Contact)
        If contact Is Nothing Then
            Exit Sub
        End If

        inEditMode = True

        LoadOptionalFields(contact)
        HideContacts()

    End Sub

    ''' <summary>
    ''' HideContacts and ShowContacts toggle the picker/detail grid and the contact list, so exactly
    ''' one of them is visible.
    ''' </summary>
    Private Sub HideContacts()
        ContactGrid.Visibility = Visibility.Visible
        ContactsList.Visibility = Visibility.Collapsed
    End Sub

    Private Sub ShowContacts()
        ContactGrid.Visibility = Visibility.Collapsed
        ContactsList.Visibility = Visibility.Visible
    End Sub

    Private Sub AddPersonButton_Click(sender As Object, e As Windows.RoutedEventArgs)

        Dim person = DirectCast(DirectCast(sender, Button).DataContext, Person)

        ' The new contact is only loaded for editing; it joins the instruction's Contacts only
        ' when OK is pressed.
        LoadOptionalFields(New Contact(DirectCast(Me.DataContext, ResponseInstruction), person))

    End Sub

    Private Sub OptionalFieldGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles OptionalFieldGridView.SelectionChanged

        If contact Is Nothing Then
            Exit Sub
        End If

        ' Additions and removals carried by the same event are both processed.
        If e.AddedItems IsNot Nothing AndAlso e.AddedItems.Count > 0 Then
            Try
                For Each item In e.AddedItems
                    If TypeOf item Is OptionalField Then
                        ' Selection edits the contact's fields live, and Contains prevents
                        ' duplicates.
                        If Not contact.OptionalFields.Contains(DirectCast(item, OptionalField)) Then contact.OptionalFields.Add(DirectCast(item, OptionalField))
                    End If
                Next
            Catch ex As ArgumentOutOfRangeException
                ' If adding throws, every item added in this event is deselected. This raises a
                ' second SelectionChanged whose RemovedItems strips any of them already added. For
                ' example, with two fields selected at once and the second rejected, the first is
                ' removed again.
                MessageBox.Show(ex.Message, Utils.GetResource("ResponseInstructions"), MessageBoxButton.OK, MessageBoxImage.Error)
                For Each item In e.AddedItems
                    OptionalFieldGridView.SelectedItems.Remove(item)
                Next
            End Try
        End If
        If e.RemovedItems IsNot Nothing Then
            For Each item In e.RemovedItems
                If TypeOf item Is OptionalField Then

                    contact.OptionalFields.Remove(DirectCast(item, OptionalField))

                End If
            Next
        End If

    End Sub

    Private Sub CancelAddOptionalFieldsButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles CancelAddOptionalFieldsButton.Click

        ' Cancel works in two stages for a new contact. From the detail view (search hidden, not
        ' editing) it only returns to the search section. A second press, with search visible,
        ' returns to the contact list. An edited contact is restored from the snapshot.
        If inEditMode OrElse SearchSection.Visibility = Visibility.Visible Then
            'Need to add the original items back
            If contact IsNot Nothing Then
                'Remove added items
                For Each item In contact.OptionalFields.Except(originalOptionalFields).ToList
                    contact.OptionalFields.Remove(item)
                Next
                'Add removed items
                For Each item In originalOptionalFields.Except(contact.OptionalFields).ToList
                    contact.OptionalFields.Add(item)
                Next
            End If

            contact = Nothing
            inEditMode = False
            ShowContacts()
            If (TryCast(Me.DataContext, ResponseInstruction) Is Nothing) Then
                NoContactsText.Visibility = Visibility.Visible
            ElseIf (TryCast(Me.DataContext, ResponseInstruction).Contacts.Count = 0) Then
                NoContactsText.Visibility = Visibility.Visible
            End If
        End If

        SearchSection.Visibility = Visibility.Visible
        ContactDetailSelection.Visibility = Visibility.Collapsed
        OKAddOptionalFieldsButton.Visibility = Visibility.Collapsed

    End Sub

    Private Sub OKAddOptionalFieldsButton_Click(sender As Object, e As Windows.RoutedEventArgs) Handles OKAddOptionalFieldsButton.Click

        ' OK needs an open contact with a person; otherwise nothing changes.
        If contact Is Nothing Then
            Exit Sub
        End If

        If contact.Person Is Nothing Then
            Exit Sub
        End If

        If inEditMode Then
            ' In edit mode the changes were already applied by the selection handler, so only the
            ' snapshot is discarded.
            originalOptionalFields.Clear()
            ShowContacts()
        Else
            Dim r As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

            If r IsNot Nothing Then
                ' If Contacts rejects the contact with an ArgumentException, the message is shown
                ' and the contact is dropped when the state resets below.
                Try
                    r.Contacts.Add(contact)
                Catch ex As ArgumentException
                    MessageBox.Show(ex.Message, Utils.GetResource("ResponseInstructions"), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

            End If

            ShowContacts()

        End If

        ' Clearing the contact and edit mode returns the panel to its idle state, so later
        ' selection events change nothing.
        contact = Nothing
        inEditMode = False

        SearchSection.Visibility = Visibility.Visible
        OKAddOptionalFieldsButton.Visibility = Visibility.Collapsed
        ContactDetailSelection.Visibility = Visibility.Collapsed

        NoContactsText.Visibility = Visibility.Collapsed

    End Sub

    Private Sub LoadOptionalFields(ByVal c As Contact)

        Dim p As Person = c.Person

        ' contact is cleared before the selection is reset, so the removals and additions this
        ' raises in SelectionChanged do not alter the previous contact or c.
        ContactDetailSelection.DataContext = Nothing
        contact = Nothing

        OptionalFieldGridView.SelectedItems.Clear()
        ContactDetailSelection.DataContext = p

        originalOptionalFields.Clear()
        ' Fields are matched by ID to the option-list instances, because the grid selects by
        ' reference. Fields with no option of the same ID are left out of both the snapshot and
        ' the selection.
        For Each item As OptionalField In c.OptionalFields
            Dim id As Guid = item.ID
            For Each o In _optionalFieldOptions
                If Object.Equals(o.ID, id) Then
                    originalOptionalFields.Add(DirectCast(o, OptionalField))
                    OptionalFieldGridView.SelectedItems.Add(o)
                    Exit For
                End If
            Next
        Next

        ' Assigned only after the selection is rebuilt, so that only the user's later changes flow
        ' into the contact.
        contact = c

        ContactDetailSelection.Visibility = Visibility.Visible
        SearchSection.Visibility = Visibility.Collapsed
        NoContactsText.Visibility = Visibility.Collapsed

        OKAddOptionalFieldsButton.Visibility = Visibility.Visible
    End Sub

    Private Sub AddEmergencyContactButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs) Handles AddEmergencyContactButton.Click

        Dim ri As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

        If ri Is Nothing Then
            Exit Sub
        End If

        ' Adds a blank emergency contact as a new grid row, ready to be filled in.
        ri.EmergencyContacts.Add(New EmergencyContact(ri, Nothing))

    End Sub

    Private Sub DeleteEmergencyContactButton_Click(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)

        Dim c As EmergencyContact = TryCast(DirectCast(sender, Button).DataContext, EmergencyContact)

        If c Is Nothing Then Return

        ' If the row for this contact is being edited, that edit is cancelled before the item can
        ' be removed.
        If EmergencyContactsGridView IsNot Nothing AndAlso EmergencyContactsGridView.RowInEditMode IsNot Nothing AndAlso EmergencyContactsGridView.RowInEditMode.DataContext IsNot Nothing AndAlso DirectCast(EmergencyContactsGridView.RowInEditMode.DataContext, Base) = c Then EmergencyContactsGridView.CancelEdit()

        Dim ri As ResponseInstruction = TryCast(Me.DataContext, ResponseInstruction)

        If ri IsNot Nothing Then
            ' The contact's Number is the label shown in the delete confirmation.
            If HelperFunctions.ConfirmDelete(Utils.GetResource("EmergencyContact"), CStr(c.Number), Nothing, True) Then
                ri.EmergencyContacts.Remove(c)
            End If
        End If

    End Sub

    Private Sub DetailsAutoCompleteBox_Initialized(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Every details box offers the same shared TransactionSettings.DetailsList.
        DirectCast(sender, RadAutoCompleteBox).ItemsSource = TransactionSettings.DetailsList
    End Sub

    Private Sub DetailsAutoCompleteBox_LostFocus(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        Dim details As String = CStr(DirectCast(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox).SelectedItem)
        ' With no selected item, the row's existing Details value is kept.
        If details Is Nothing Then Return
        DirectCast(DirectCast(e.Source, Telerik.Windows.Controls.RadAutoCompleteBox).DataContext, EmergencyContact).Details = details
    End Sub

#End Region

End Class
