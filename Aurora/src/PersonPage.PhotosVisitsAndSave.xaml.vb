' Handles the person page's photo list, scheduled visits and their attendees, quick visit status
' changes, drag and drop between item lists, and saving or reloading the person. Adding or editing
' a photo opens an ImageEditorUI bound to _person inside a modal ValvivioDialogWindow, and
' RefreshPhotoBinding resyncs the selector and displayed image once the dialog returns. Save
' checks the database connection and gathers page and model validation messages, and it calls
' WorkerSave only when both pass. On a concurrency conflict that the user chooses to overwrite,
' WorkerSave calls Refresh(True) and retries itself. Handlers share _person, _filterText,
' _isDragging, _startPosition and the credential and site view model lists.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows.Markup
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Data.PropertyGrid
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Media.Imaging
Imports Telerik.Windows.Media.Imaging.FormatProviders
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged
#Region "Declarations"

#End Region

#Region "PhotoEdit"
    ''' <summary>
    ''' Clears the selection when there is no person or photo list, or when an empty list still
    ''' reports a positive index, and then rebinds the displayed photo to match.
    ''' </summary>
    Private Sub PhotoSelector_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PhotoSelector.SelectionChanged
        If _person IsNot Nothing AndAlso _person.Photos IsNot Nothing AndAlso _person.Photos.Count = 0 AndAlso PhotoSelector.SelectedIndex > 0 Then
            PhotoSelector.SelectedIndex = -1
        ElseIf _person Is Nothing OrElse
            _person.Photos Is Nothing Then
            PhotoSelector.SelectedIndex = -1
        End If
        RefreshPhotoBinding()
    End Sub

    Private Sub AddPhoto_Click(sender As Object, e As RoutedEventArgs) Handles AddPhoto.Click
        If _person Is Nothing Then Exit Sub
        Dim imageEditor = New ImageEditorUI()
        imageEditor.DataContext = _person
        imageEditor.IsEditing = False
        ' -1 marks a missing photo list, so a list that the editor creates still counts as a
        ' change after the dialog closes; e.g. Nothing before and 1 photo after gives 1 ≠ -1 and
        ' selects index 0.
        Dim currentCount As Integer = -1

        If _person.Photos IsNot Nothing Then
            currentCount = _person.Photos.count
        End If

        Dim win = New ValvivioDialogWindow With {
            .Content = imageEditor,
            .ResizeMode = ResizeMode.NoResize, .Title = GetResource("ImageEditor", Nothing), .WindowStartupLocation = WindowStartupLocation.CenterScreen}
        ' ShowDialog blocks until the editor window closes, so the count comparison below sees any
        ' photo the editor added.
        win.ShowDialog()
        If Not _person.Photos Is Nothing Then
            ' Any change in count selects the last photo; e.g. 3 photos before and 4 after selects
            ' index 3.
            If Not currentCount = _person.Photos.Count Then
                RefreshPhotoBinding(_person.Photos.Count - 1)
            End If
        End If
    End Sub

    Private Sub DeletePhoto_Click(sender As Object, e As RoutedEventArgs) Handles DeletePhoto.Click
        Try
            ' nextIndex starts at the deleted photo's position, so the photo that slides into that
            ' slot becomes the new selection.
            Dim nextIndex As Integer = PhotoSelector.SelectedIndex
            If nextIndex >= 0 Then
                Dim result As MessageBoxResult = MessageBox.Show(GetResource("ConfirmPersonPhotoDeletion", Nothing), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                If result = Windows.MessageBoxResult.Yes Then
                    _person.Photos.Remove(PhotoSelector.SelectedItem)
                    ' Deleting the last photo leaves nextIndex one past the end, so it steps back.
                    ' Removing index 2 of 3 leaves 2 photos and selects index 1; removing the only
                    ' photo gives -1, which means no selection.
                    If nextIndex >= _person.Photos.Count Then
                        nextIndex -= 1
                    End If
                    PhotoSelector.SelectedIndex = nextIndex
                    If PhotoSelector.SelectedIndex = _person.Photos.Count Then  'Just called to refresh the currently selected photo
                        RefreshPhotoBinding(_person.Photos.Count - 1)
                    Else
                        RefreshPhotoBinding(PhotoSelector.SelectedIndex)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A failure during confirmation, removal or rebinding is logged with its full text and
            ' reported with a generic message instead of propagating.
            Dim ErrorMessage As String = GetResource("ErrorDeletingPhoto", Nothing)
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(ErrorMessage, GetResource("DeletePhoto", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub EditPhoto_Click(sender As Object, e As RoutedEventArgs) Handles EditPhoto.Click
        If _person Is Nothing Then Exit Sub
        ' Editing needs a current selection because ImageIndex and the image loaded below both
        ' come from PhotoSelector.SelectedIndex.
        If _person.Photos Is Nothing OrElse _person.Photos.Count = 0 OrElse PhotoSelector.SelectedIndex < 0 Then Exit Sub
        Dim imageEditor = New ImageEditorUI()
        imageEditor.DataContext = _person
        imageEditor.IsEditing = True
        imageEditor.ImageIndex = PhotoSelector.SelectedIndex
        Dim EXT As Enums.ImageExtension = _person.Photos(PhotoSelector.SelectedIndex).Extension
        ' The name of the stored extension enum picks the Telerik format provider, and an
        ' extension with no provider ends the edit quietly before any dialog opens.
        Dim imageFormatProvider As IImageFormatProvider = ImageFormatProviderManager.GetFormatProviderByExtension(EXT.ToString)
        If imageFormatProvider Is Nothing Then Exit Sub
        ' Decodes the stored photo into the editor so the user starts from the saved image.
        imageEditor.TelerikImageEditorUI.Image = imageFormatProvider.Import(_person.Photos(PhotoSelector.SelectedIndex).Image)
        imageEditor.ExistingImageExtension = EXT.ToString
        Dim win = New ValvivioDialogWindow With {
            .Content = imageEditor,
            .ResizeMode = ResizeMode.NoResize, .Title = GetResource("ImageEditor", Nothing), .WindowStartupLocation = WindowStartupLocation.CenterScreen
        }
        win.ShowDialog()
        ' After the dialog closes, the list items are re-rendered and the Image.Source binding is
        ' pushed again, so a photo whose content changed in place is redrawn.
        imageEditor.IsEditing = False
        PhotoSelector.Items.Refresh()
        RefreshPhotoBinding(imageEditor.ImageIndex)
        Dim photoExpression As BindingExpression = DisplayPhoto.GetBindingExpression(System.Windows.Controls.Image.SourceProperty)
        If photoExpression IsNot Nothing Then
            photoExpression.UpdateTarget()
        End If
    End Sub

    ''' <summary>
    ''' Turns vertical wheel movement into horizontal scrolling of the selector's ScrollViewer: a
    ''' positive delta steps left, and zero or a negative delta steps right.
    ''' </summary>
    Private Sub PhotoSelector_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs)
        ' The ScrollViewer is searched for inside the element that raised the event.
        Dim scroll = FindVisualChild(Of ScrollViewer)(DirectCast(e.Source, Visual))
        If scroll IsNot Nothing Then
            If e.Delta > 0 Then
                scroll.LineLeft()
            Else
                scroll.LineRight()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search of the visual tree that tests each child before its descendants and
    ''' returns the first match in that order, or Nothing when no descendant matches; the starting
    ''' element itself is never tested.
    ''' </summary>
    Private Function FindVisualChild(Of T As Visual)(ByVal visual As Visual) As T
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(visual) - 1
            Dim child As Visual = DirectCast(VisualTreeHelper.GetChild(visual, i), Visual)
            If child IsNot Nothing Then
                Dim correctlyTyped As T = TryCast(child, T)
                If correctlyTyped IsNot Nothing Then
                    Return correctlyTyped
                End If
                Dim result As T = FindVisualChild(Of T)(child)
                If result IsNot Nothing Then
                    Return result
                End If
            End If

        Next
        Return Nothing
    End Function

#End Region

#Region "Visits"
    ''' <summary>
    ''' Checks connectivity before asking the person to create a visit, then selects the new visit
    ''' in the grid. A lost connection during the call and a permission failure are each reported in
    ''' a message box.
    ''' </summary>
    Private Sub ScheduleVisit_Click(sender As Object, e As RoutedEventArgs)
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If _person IsNot Nothing Then
            Try
                Dim newVisit = _person.ScheduleVisit()
                If newVisit IsNot Nothing Then
                    ScheduledVisitsGridView.SelectedItem = newVisit
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Security.SecurityException
                MessageBox.Show(ex.Message)
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Commits the grid's pending edit as soon as a cell's drop-down closes, so the chosen value
    ''' reaches the bound row without the user leaving the cell.
    ''' </summary>
    Private Sub Cell_DropDownClosed(sender As Object, e As EventArgs)
        ScheduledVisitsGridView.CommitEdit()
    End Sub

#End Region

#Region "Visitors"

    ''' <summary>
    ''' The command parameter is the target PersonList and the clicked element's DataContext is the
    ''' person to add. The possible-attendees view is refreshed even when the parameter isn't a
    ''' PersonList.
    ''' </summary>
    Private Sub AddPerson_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim sourceCol As PersonList = TryCast(e.Parameter, PersonList)
        If sourceCol IsNot Nothing Then
            sourceCol.Add(CType(e.OriginalSource.DataContext, Person))
        End If
        ' FindResource searches upward from the command source, so the PossibleAttendeesCVS
        ' resource must be in scope there; a missing key makes this throw.
        DirectCast(e.Source.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub

    Private Sub AddPerson_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Mirrors AddPerson_Executed, except that the possible-attendees view is not refreshed here.
    ''' </summary>
    Private Sub RemovePerson_Executed(sender As Object, e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim sourceCol As PersonList = TryCast(e.Parameter, PersonList)
        If sourceCol IsNot Nothing Then
            sourceCol.Remove(CType(e.OriginalSource.DataContext, Person))
        End If
    End Sub

    Private Sub RemovePerson_CanExecute(sender As Object, e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' The page's own person can't be removed from the list, so the command is disabled on that
        ' row.
        If Equals(e.OriginalSource.DataContext, _person) Then
            e.CanExecute = False
        Else
            e.CanExecute = True
        End If
    End Sub

    Private Sub ShowAddAttendeePopUp_Click(sender As Object, e As RoutedEventArgs)
        ' Toggles the popup: the right-hand side compares IsOpen with False, so an open popup
        ' closes and a closed one opens.
        AddAttendeePopup.IsOpen = AddAttendeePopup.IsOpen = False
    End Sub

    Private Sub VisitorPersonNameCriteria_TextChanged(sender As Object, e As TextChangedEventArgs)
        ' Stores the lower-cased text in _filterText and refreshes the PossibleAttendeesCVS view
        ' at once so its contents are re-evaluated.
        _filterText = DirectCast(e.OriginalSource, TextBox).Text.ToLower()
        DirectCast(sender.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub

    Private Sub CriteriaTextBox_Loaded(sender As Object, e As RoutedEventArgs)
        ' The criteria box starts empty each time it is loaded.
        DirectCast(sender, TextBox).Clear()
    End Sub
#End Region

#Region "Quick Status Change"
    Private Sub RadSplitButton_DropDownOpening(sender As Object, e As RoutedEventArgs)
        Dim splitButton = DirectCast(e.OriginalSource, RadSplitButton)
        Dim statusList = TryCast(splitButton.DropDownContent, ListBox)
        Dim selectedVisit = TryCast(splitButton.DataContext, Visit)
        ' Options depend on the current status. Confirmed offers Cancelled or Denied, Denied
        ' offers Cancelled, and any other status leaves the list empty.
        If selectedVisit IsNot Nothing And statusList IsNot Nothing Then
            ' The list is rebuilt on every opening, so options from an earlier visit or status
            ' never linger.
            statusList.Items.Clear()
            Select Case selectedVisit.Status
                Case VisitStatus.Confirmed
                    statusList.Items.Add(VisitStatus.Cancelled)
                    statusList.Items.Add(VisitStatus.Denied)
                Case VisitStatus.Denied
                    statusList.Items.Add(VisitStatus.Cancelled)
            End Select
        End If
    End Sub

    Private Sub VisitStatusOptions_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 Then 'i.e. a user made a selection from the list of statuses
            Dim lb = TryCast(e.OriginalSource, ListBox)
            If lb IsNot Nothing Then
                ' The popup closes before the change is applied, so it is gone even if the status
                ' change throws.
                Dim parentPopup = lb.ParentOfType(Of Popup)
                If parentPopup IsNot Nothing Then
                    parentPopup.IsOpen = False
                End If
                ' lb.DataContext is passed as the visit, and the selected item is one of the
                ' VisitStatus values added in RadSplitButton_DropDownOpening.
                DoQuickStatusChange(lb.DataContext, CType(lb.SelectedItem, Enums.VisitStatus))
            End If
        End If
    End Sub

    Private Sub QuickStatusChange_Click(sender As Object, e As RoutedEventArgs)
        ' when user clicks on box next to dropdown, which performs the default action (Approve, CheckIn, or CheckOut),
        ' this method handles the quick status change
        Dim splitButton = TryCast(e.OriginalSource, RadSplitButton)
        If splitButton IsNot Nothing Then
            ' The visit comes from the button's DataContext and the target status from its
            ' content's DataContext, which has to convert to a VisitStatus.
            DoQuickStatusChange(splitButton.DataContext, CType(splitButton.Content.DataContext, Enums.VisitStatus))
        End If
    End Sub

    ''' <summary>
    ''' Sets the status, sends the notification, and then stamps the current time only for Arrived
    ''' or Departed; every other status leaves Arrival and Departure untouched. The email is sent
    ''' before the timestamp is set.
    ''' </summary>
    Private Sub DoQuickStatusChange(currentVisit As Visit, action As Enums.VisitStatus)
        currentVisit.Status = action
        currentVisit.SendNotificationEmail()
        Select Case action
            Case VisitStatus.Arrived
                currentVisit.Arrival = DateTime.Now
            Case VisitStatus.Departed
                currentVisit.Departure = DateTime.Now
        End Select
    End Sub
#End Region

    ''' <summary>
    ''' Closes whichever Popup contains the clicked element; an element outside any popup does
    ''' nothing.
    ''' </summary>
    Private Sub Button_Click(sender As Object, e As RoutedEventArgs)
        Dim p = DirectCast(sender, FrameworkElement).ParentOfType(Of Popup)
        If p IsNot Nothing Then p.IsOpen = False
    End Sub

    ''' <summary>
    ''' Safe to call from any thread: off the UI thread it re-invokes itself synchronously through
    ''' the popup's Dispatcher, so IsOpen is always changed on the thread that owns
    ''' clickSenderPopup.
    ''' </summary>
    Private Sub ClosePopup()
        If clickSenderPopup.Dispatcher.CheckAccess() Then
            clickSenderPopup.IsOpen = False
        Else
            clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), System.Windows.Threading.DispatcherPriority.Normal, New Object() {})
        End If
    End Sub

    ''' <summary>
    ''' Records where a press began and clears the drag flag, which gives PreviewMouseMove a
    ''' starting point for its threshold test.
    ''' </summary>
    Private Sub DockPanel_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        _isDragging = False
        _startPosition = e.GetPosition(Nothing)
    End Sub

    Private Sub DockPanel_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        If e.LeftButton = MouseButtonState.Pressed And Not _isDragging Then
            Dim mousePos = e.GetPosition(Nothing)
            ' A drag starts only after the pointer passes the system minimum drag distance on
            ' either axis; e.g. with a threshold of 4 pixels, a 3-pixel jitter stays a click.
            If Math.Abs(mousePos.X - _startPosition.X) > SystemParameters.MinimumHorizontalDragDistance OrElse Math.Abs(mousePos.Y - _startPosition.Y) > SystemParameters.MinimumVerticalDragDistance Then
                ' _isDragging stays True until the next mouse down, so one press starts at most
                ' one drag. DoDragDrop blocks until the drop ends, and the sender element itself
                ' is the dragged data.
                _isDragging = True
                System.Windows.DragDrop.DoDragDrop(sender, sender, DragDropEffects.Move)
            End If
        End If
    End Sub

    Private Sub DockPanel_GiveFeedback(sender As Object, e As GiveFeedbackEventArgs)

    End Sub

    ''' <summary>
    ''' Allows Move only when a Grid is dragged from a different ItemsControl whose ItemsSource has
    ''' the same runtime type as this one. Dragging within one list, or between lists of different
    ''' types, shows no-drop.
    ''' </summary>
    Private Sub ItemsControl_DragOver(sender As Object, e As DragEventArgs)
        e.Effects = DragDropEffects.None
        If e.Data.GetDataPresent(GetType(Grid)) Then
            Dim context = CType(e.Data.GetData(GetType(Grid)), Grid)
            If Not Equals(sender, context.ParentOfType(Of ItemsControl)) AndAlso Equals(CType(sender, ItemsControl).ItemsSource.GetType(), context.ParentOfType(Of ItemsControl).ItemsSource.GetType()) Then
                e.Effects = DragDropEffects.Move
            End If
        End If
    End Sub

    ''' <summary>
    ''' Persists the person and, on success, clears the grid's validation errors and the settings of
    ''' credential site view models whose credential no longer has settings for that site. Returns
    ''' True only when the save completes without an exception, and every failure is reported here
    ''' instead of being rethrown.
    ''' </summary>
    Private Function WorkerSave() As Boolean
        Dim success As Boolean = False
        Dim messages As New List(Of String)
        Dim errs As New List(Of ValvivioValidationError)
        Try
            _person.Save()
            HelperFunctions.ResetValidationErrors(ScheduledVisitsGridView)

            'Remove secondary attributes from any credential setting sites that were just reset back to their empty values
            'NOTE: Once we attempt a save and nothing throws an error, then these should be in sync with what is present in the database
            For Each vm As CredentialSiteViewModel In _credentialsiteVMs
                If vm.Credential IsNot Nothing Then
                    If Not vm.Credential.HasSettingsForSite(vm.Site) Then
                        vm.ClearSettings()
                    End If
                End If
            Next
            success = True
        Catch ex As ValvivioConcurrencyException
            Dim caption = GetResource("ConcurrencyExceptionTitle", Nothing)
            Dim message = GetResource("ConcurrencyExceptionMessage", Nothing)
            ' On a concurrency conflict, No calls Refresh(False) and returns False. Yes calls
            ' Refresh(True) and recurses, so repeated conflicts keep asking until a save succeeds,
            ' the user answers No, or another error occurs.
            If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = System.Windows.MessageBoxResult.No Then
                _person.Refresh(False)
            Else
                _person.Refresh(True)
                success = WorkerSave()
            End If
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Security.SecurityException
            MessageBox.Show(ex.Message, GetResource("NoFeaturePermission", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim ErrorMessage As String = GetResource("SaveError", Nothing)
            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(ErrorMessage, GetResource("Person", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Runs the whole save: connection check, validation, WorkerSave, then resync of the UI.
    ''' Returns False without saving when the database is unreachable, no person is loaded, or
    ''' validation fails.
    ''' </summary>
    Public Function Save() As Boolean
        ' Reloads CardPin's text from its binding source before validation runs.
        If CardPin.GetBindingExpression(TextBox.TextProperty) IsNot Nothing Then
            CardPin.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
        End If
        Dim success As Boolean = False
        Dim messages As New List(Of String)
        Dim errs As New List(Of ValvivioValidationError)
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If

        ' Non-empty tooltip text on the card details is treated as a pending error and joins the
        ' messages that ValidationHelper collects.
        If CardNumberDetails.DataContext IsNot Nothing AndAlso CardNumberDetails.ToolTip IsNot Nothing Then
            If Not String.IsNullOrEmpty(CStr(CardNumberDetails.ToolTip)) Then messages.Add(CStr(CardNumberDetails.ToolTip))
        End If

        If _person IsNot Nothing Then
            ' AndAlso means the model's Validate runs only when page validation passed, so errs
            ' stays empty whenever the page itself is invalid.
            If ValidationHelper.IsValid(Me, messages) AndAlso _person.Validate(errs) Then
                success = WorkerSave()

                If success And _person IsNot Nothing Then

                    PersonHasErrors = False

                    'Required in order to mark the newly enrolled cards as active, which only happens upon a successful save
                    CollectionViewSource.GetDefaultView(_person.Credentials).Refresh()

                    'Update the bindings for the combo box filter, in case something got changed as credential or credential settings
                    'NOTE: Could be a new credential type enrollment here, or merely an update to the number or site settings
                    BindingOperations.GetBindingExpressionBase(Me.CredentialPageSelector, ItemsControl.ItemsSourceProperty).UpdateTarget()
                End If
            Else
                ' All messages go into a single message box, and existingMessages drops
                ' duplicates, so the same text reported twice is shown once.
                Dim existingMessages As New List(Of String)
                ValidationHelper.RevalidateBindings(Me, errs)
                HelperFunctions.DisplayDependentValidationErrors(ScheduledVisitsGridView)

                Dim builder As New Text.StringBuilder()

                'Display validation errors on the UI all at once - this ensures no crossover logic duplication
                For Each message In messages
                    If Not existingMessages.Contains(message) Then
                        builder.AppendLine(message)
                        existingMessages.Add(message)
                    End If
                Next

                For Each validationError In errs
                    Dim instance As Object = validationError.Instance
                    Dim formatted As String
                    ' An error whose instance prints as blank is labelled with the resource text
                    ' for its first property name instead; otherwise an instance text of "Card 12"
                    ' and a message of "is required" give "Card 12: is required".
                    If String.IsNullOrWhiteSpace(instance.ToString()) Then
                        formatted = $"{Utils.GetResource(validationError.PropertyNames(0))}: {validationError.ErrorMessage}"
                    Else
                        formatted = $"{instance}: {validationError.ErrorMessage}"
                    End If
                    If Not existingMessages.Contains(formatted) Then
                        existingMessages.Add(formatted)
                        builder.AppendLine(formatted)
                    End If
                Next

                MessageBox.Show(builder.ToString(), GetResource("Person", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If

        Return success
    End Function

    ''' <summary>
    ''' Calls Refresh(True) on the common, site and per-principal optional field lists and then on
    ''' the person, and finally redraws the photo list and the displayed photo from the reloaded
    ''' data.
    ''' </summary>
    Public Sub Refresh()
        If ApplicationSettings.CommonOptionalFields IsNot Nothing Then ApplicationSettings.CommonOptionalFields.Refresh(True)
        If ApplicationSettings.SiteOptionalFields IsNot Nothing Then ApplicationSettings.SiteOptionalFields.Refresh(True)
        If _currentPrincipal IsNot Nothing AndAlso _currentPrincipal.Sites IsNot Nothing Then
            For Each principalSite In _currentPrincipal.Sites
                principalSite.OptionalFields.Refresh(True)
            Next
        End If
        If _person IsNot Nothing Then
            _person.Refresh(True)
            PhotoSelector.Items.Refresh()

            Dim photoExpression As BindingExpression = DisplayPhoto.GetBindingExpression(System.Windows.Controls.Image.SourceProperty)
            If photoExpression IsNot Nothing Then
                photoExpression.UpdateTarget()
            End If
        End If
    End Sub

    Private Sub CredentialInfoSection_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ChangeSelectedSite()
    End Sub

    Private Sub ChangeSelectedSite()
        'Selects the appropriate site setting and associated double for those determined to match the global site setb
        'NOTE: Site is optional in Global Settings, so may be Nothing.
        If PersistantData.CurrentSite IsNot Nothing Then
            ' Selects the view model whose Site equals the current site; when none matches, or no
            ' current site is set, the first entry is selected.
            Dim vm = CredentialSiteEnrollmentPossibilities.FirstOrDefault(Function(vm1) vm1.Site = PersistantData.CurrentSite)
            If vm IsNot Nothing Then
                CredentialSettingsBySiteItemsControl.SelectedItem = vm
            Else
                CredentialSettingsBySiteItemsControl.SelectedIndex = 0
            End If
        Else
            CredentialSettingsBySiteItemsControl.SelectedIndex = 0
        End If
    End Sub

    Private Sub OptionalFields_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        ' Uses the same selection rule as ChangeSelectedSite, applied to the OptionalFields
        ' ListBox found by name in the GroupBox and matched against _personsiteVMs.
        Dim optionalFieldsList As Object = DirectCast(sender, System.Windows.Controls.GroupBox).FindName("OptionalFields")

        If PersistantData.CurrentSite IsNot Nothing Then
            Dim vm = _personsiteVMs.FirstOrDefault(Function(vm1) vm1.Site = PersistantData.CurrentSite)
            If vm IsNot Nothing Then
                DirectCast(optionalFieldsList, ListBox).SelectedItem = vm
            Else
                DirectCast(optionalFieldsList, ListBox).SelectedIndex = 0
            End If
        Else
            DirectCast(optionalFieldsList, ListBox).SelectedIndex = 0
        End If
    End Sub

    ''' <summary>
    ''' Adds a dropped optional field label to the current principal's preview list, which is capped
    ''' at four entries; a drop onto a full list, or of any other view model type, is ignored.
    ''' </summary>
    Private Sub PreviewOptionalFieldsItemsControl_Drop(sender As Object, e As DragEventArgs)
        If e.Data.GetDataPresent(GetType(System.Windows.Controls.Label)) Then
            ' Thread.CurrentPrincipal must be a ValvivioPrincipal, or this cast throws.
            Dim preview = CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields
            If preview.Count >= 4 Then Return
            Dim source = CType(e.Data.GetData(GetType(System.Windows.Controls.Label)), System.Windows.Controls.Label)
            Dim OptionalField = source.DataContext
            Try
                ' Select Case compares exact runtime types, so a subclass of either view model
                ' falls through to Case Else.
                Select Case OptionalField.GetType
                    Case GetType(PersonOptionalFieldViewModel)
                        preview.Add(New PreviewOptionalField(DirectCast(OptionalField, PersonOptionalFieldViewModel).OptionalField))
                    Case GetType(PersonSiteOptionalFieldViewModel)
                        Dim pso = DirectCast(OptionalField, PersonSiteOptionalFieldViewModel)
                        ' Site-level fields also carry their site into the preview entry.
                        preview.Add(New PreviewOptionalField(pso.OptionalField, pso.Site))
                    Case Else
                        Return
                End Select
            Catch e1 As InvalidOperationException

            End Try


        End If
    End Sub
End Class
