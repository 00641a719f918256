' Manages the credentials shown on a person page: choosing the selected credential (with a
' validation check that can undo the choice), reacting when the person's credential collection
' changes, paging between credentials, adding, cloning and deleting credentials, and rebuilding
' the photo binding. The click handlers set the `_addingCredential` and `_deletingCredential`
' flags around collection edits. `CredentialCollectionChanged` and the `SelectedCredential` setter
' read those flags to decide what to select and whether to validate or warn. Adding and cloning
' first check the database connection, then validate the credential currently on screen, and show
' the combined error list instead of changing anything when validation fails.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Security
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.HelpProvider
Imports Valvivio.ResourceTools

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged

#Region "Credential Stuff"
    ''' <summary>
    ''' When the selection changes away from a credential that fails validation, the new value is
    ''' stored briefly, the errors are shown, and the old credential is selected again through a
    ''' dispatcher call. That deferred call re-enters this setter after the current change has
    ''' finished, rather than during it.
    ''' </summary>
    Public Property SelectedCredential As Credential
        Get
            Return _selectedCredential
        End Get
        Set(value As Credential)
            ' The previous value is kept because validation, the revert and the
            ' `PinChangedEventHandler` swap below all act on it after the field is overwritten.
            Dim oldCredential As Credential = _selectedCredential
            ' `Object.Equals` handles Nothing on either side. Setting Nothing while Nothing is
            ' already selected still raises `PropertyChanged`, so bindings refresh; setting the
            ' same credential again does nothing.
            If Object.Equals(oldCredential, value) Then
                If value Is Nothing Then
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCredential"))
                End If
            Else
                _selectedCredential = value
                Dim _currentErrors As New List(Of String)
                Dim _valvivioValidationErrors As New List(Of ValvivioValidationError)
                ' Validation is skipped while a delete is in progress and when nothing was
                ' selected before. `OrElse` short-circuits: if `ValidateCardNumber` fails,
                ' `oldCredential.Validate` is not called, and `_valvivioValidationErrors` stays
                ' empty.
                If Not _deletingCredential AndAlso oldCredential IsNot Nothing AndAlso (Not ValidateCardNumber(_currentErrors) OrElse Not oldCredential.Validate(_valvivioValidationErrors)) Then
                    ' Pushes the source value back into the PIN text box so it shows what is
                    ' actually stored before the errors are displayed.
                    If CardPin.GetBindingExpression(TextBox.TextProperty) IsNot Nothing Then
                        CardPin.GetBindingExpression(TextBox.TextProperty).UpdateTarget()
                    End If
                    ValidationHelper.RevalidateBindings(CredentialInfo, _valvivioValidationErrors)

                    ' The message lists the card number errors first, then each model error
                    ' formatted as "Instance: message". A model error whose formatted text already
                    ' appears among the card number errors is not repeated.
                    Dim _stringBuilder As New StringBuilder
                    For Each _err As String In _currentErrors
                        _stringBuilder.AppendLine(_err)
                    Next

                    For Each _err As ValvivioValidationError In _valvivioValidationErrors
                        Dim formattedError As String = String.Format("{0}: {1}", _err.Instance, _err.ErrorMessage)
                        If _currentErrors.Contains(formattedError) = False Then
                            _stringBuilder.AppendLine(formattedError)
                        End If
                    Next

                    MessageBox.Show(_stringBuilder.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    'Return to the previous credential so its errors can be corrected.
                    Me.Dispatcher.BeginInvoke(Sub() SelectedCredential = oldCredential, DispatcherPriority.Normal, Nothing)
                Else
                    ' Only an accepted change (valid, first selection, or during a delete) reaches
                    ' the site view models and raises `PropertyChanged`.
                    For Each siteVM As CredentialSiteViewModel In _credentialsiteVMs
                        siteVM.Credential = value
                    Next
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("SelectedCredential"))
                    ' After a delete the card number check is run again with no error list, so any
                    ' result it produces is not collected here.
                    If _deletingCredential Then
                        ValidateCardNumber(Nothing)
                    End If
                End If

                ' The PIN handler moves to the new credential in both branches. On a revert, the
                ' deferred call moves it back to the old credential.
                If oldCredential IsNot Nothing Then
                    RemoveHandler oldCredential.PropertyChanged, AddressOf PinChangedEventHandler
                End If
                If _selectedCredential IsNot Nothing Then
                    AddHandler _selectedCredential.PropertyChanged, AddressOf PinChangedEventHandler
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Handles removals first, then additions, and both can run for one change notification.
    ''' Removal matters only when nothing is selected or the selected credential is among the
    ''' removed items.
    ''' </summary>
    Private Sub CredentialCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        If e.OldItems IsNot Nothing AndAlso (SelectedCredential Is Nothing OrElse e.OldItems.Contains(SelectedCredential)) Then
            Dim wasIsNew As Boolean = False

            If SelectedCredential IsNot Nothing Then
                ' Captured before reselecting, because afterwards `SelectedCredential` refers to a
                ' different credential.
                wasIsNew = SelectedCredential.IsNew
            End If
            'Select the last credential after one was removed.
            SelectedCredential = If(_person.Credentials.Count > 0, _person.Credentials(_person.Credentials.Count - 1), Nothing)
            ' The "deleted by another user" warning is shown only when the page is hosted in
            ' navigation, the removal was not started by the delete button here, and the removed
            ' credential was not new.
            If NavigationService IsNot Nothing AndAlso Not _deletingCredential AndAlso Not wasIsNew Then
                Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
                Dim message As String = CStr(LocalizationExtension.GetResource("CredentialDeletedByAnotherUser", Nothing))

                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            ' Cleared here as well as in `DeleteCredential_Click`, so the flag does not outlive
            ' the removal it marked.
            _deletingCredential = False

        End If

        ' New items are selected when this page started the add, or when nothing was selected. The
        ' last new item wins; for example, one added item has index 0.
        If e.NewItems IsNot Nothing AndAlso (_addingCredential OrElse SelectedCredential Is Nothing) Then
            'Select the credential that was added last.
            SelectedCredential = e.NewItems(e.NewItems.Count - 1)
            _addingCredential = False

        End If

    End Sub
#End Region


#Region "Pager"
    'NAVIGATES FORWARD OR BACKWARDS BETWEEN THE CREDENTIALS.
    Private Sub PreviousCredentialPage_Click(sender As Object, e As RoutedEventArgs)
        ' Stays on the first page instead of going to index -1.
        If CredentialPageSelector.SelectedIndex > 0 Then
            CredentialPageSelector.SelectedIndex -= 1
        End If
    End Sub

    Private Sub NextCredentialPage_Click(sender As Object, e As RoutedEventArgs)
        ' Stays on the last page; with 5 items, index 4 does not advance.
        If CredentialPageSelector.SelectedIndex < CredentialPageSelector.Items.Count - 1 Then
            CredentialPageSelector.SelectedIndex += 1
        End If
    End Sub
#End Region

#Region "Adding A Credential"

    ''' <summary>
    ''' Shows the card format selection dialog and returns the user's selection.
    ''' </summary>
    ''' <param name="excludeMagneticStripe">Is the card format option containing Magnetic Stripe to be  removed</param>
    ''' <returns>The selected card format</returns>
    ''' <remarks></remarks>
    Private Function GetSelectedCardFormat(ByVal excludeMagneticStripe As Boolean) As CardFormat

        ' Passing True restricts the choices to Wiegand formats, which leaves out magnetic stripe.
        Dim _cardFormatFilter As CardFormatTypeOptionsFilter = CardFormatTypeOptionsFilter.All
        If excludeMagneticStripe Then
            _cardFormatFilter = CardFormatTypeOptionsFilter.Wiegand
        End If

        Dim selectCFDialog As New ValvivioDialogWindow
        ' The dialog style dictionary is loaded once, on first use, before the style lookup below
        ' needs it.
        If stylesDictionary.Source Is Nothing Then
            stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
        End If

        Dim selectCFVM As New SelectCardFormatViewModel(_cardFormatFilter)
        Dim selectedCardFormat As CardFormat = Nothing
        Help.SetKeyword(selectCFDialog, "/BEST_Offline_Integration/BEST_Guest_Credential.htm")


        selectCFDialog.DataContext = selectCFVM
        selectCFDialog.Title = CStr(LocalizationExtension.GetResource("CardFormat", Nothing))
        selectCFDialog.Style = stylesDictionary("NewCredentialSelectCardFormatStyle")
        selectCFDialog.Height = 250
        selectCFDialog.Width = 400
        selectCFDialog.SizeToContent = SizeToContent.Manual
        selectCFDialog.ShowDialog()
        ' A cancelled dialog returns Nothing, which callers treat as "do not create".
        If Not selectCFVM.WasCancelled Then
            selectedCardFormat = selectCFVM.SelectedCardFormat
        End If

        Return selectedCardFormat


    End Function

    ''' <summary>
    ''' Shows the dialog that creates a new BEST card and returns the credential that was created.
    ''' </summary>
    Private Function CreateBESTCard() As Credential
        Dim _cardFormatFilter As CardFormatTypeOptionsFilter = CardFormatTypeOptionsFilter.All

        ' The dialog hosts `CreateBESTCardUC`, which receives the current person as cardholder;
        ' the result is read from the control after the modal dialog closes.
        Dim createBestCardDialog As New ValvivioDialogWindow
        Dim createBestCardUC As New CreateBESTCardUC
        createBestCardUC.Cardholder = _person
        Help.SetKeyword(createBestCardDialog, "/BEST_Offline_Integration/BEST_Guest_Credential.htm")
        createBestCardDialog.Content = createBestCardUC


        createBestCardDialog.Title = CStr(LocalizationExtension.GetResource("CardFormat", Nothing))
        createBestCardDialog.Height = 550
        createBestCardDialog.Width = 800
        createBestCardDialog.SizeToContent = SizeToContent.Manual
        createBestCardDialog.ShowDialog()

        Return createBestCardUC.NewCardCreated
    End Function

    Private Sub GuestCreated(sender As Object, e As GuestCardEventArgs)
    End Sub

    ''' <summary>
    ''' Method handles the creation of a new credential
    ''' </summary>
    ''' <param name="type">The type of the credential to be created</param>
    Private Function AddNewCredential(type As Enums.CredentialType) As Credential
        ' Checked before anything else, so no dialog or validation runs while the database is
        ' unreachable.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return Nothing
        End If

        Dim _currentErrors As New List(Of String)
        Dim _valvivioValidationErrors As New List(Of ValvivioValidationError)
        ' When no credential is on screen (the context is empty or is the `Person`), there is
        ' nothing to validate and the add proceeds. Otherwise both the card number check and the
        ' credential's own validation must pass; `AndAlso` skips the second when the first fails.
        If CredentialInfo.DataContext Is Nothing OrElse TypeOf (CredentialInfo.DataContext) Is Person OrElse (ValidateCardNumber(_currentErrors) AndAlso CType(CredentialInfo.DataContext, Credential).Validate(_valvivioValidationErrors)) Then
            Try
                If _person IsNot Nothing Then
                    Dim credential As Credential = Nothing
                    ' Set before creating, so `CredentialCollectionChanged` selects the new
                    ' credential when it enters the collection.
                    _addingCredential = True
                    If _person.Credentials Is Nothing = False Then
                        ' Non-BEST types are created by the collection itself. BEST cards come
                        ' from the creation dialog and are added here.
                        If type <> CredentialType.BEST Then
                            credential = _person.Credentials.Create(type)
                        Else
                            credential = CreateBESTCard()
                            If credential IsNot Nothing Then 'If a new card format was created then add the credential to the person

                                ' The BEST credential is added only if no existing credential uses
                                ' the same `CardFormat` instance (reference comparison with `Is`).
                                If _person.Credentials.FirstOrDefault(Function(x) x.CardFormat Is credential.CardFormat) Is Nothing Then

                                    _person.Credentials.Add(credential)
                                End If
                            End If
                        End If
                    End If
                    _addingCredential = False

                    ' The created credential, or Nothing when the BEST dialog produced none. Error
                    ' paths and a missing person fall through to Nothing at the end.
                    Return credential


                End If
            Catch ex As SecurityException
                Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), caption)
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        Else
            ValidationHelper.RevalidateBindings(CredentialInfo, _valvivioValidationErrors)

            Dim _stringBuilder As New StringBuilder
            For Each _err As String In _currentErrors
                _stringBuilder.AppendLine(_err)
            Next

            For Each _err As ValvivioValidationError In _valvivioValidationErrors
                Dim formattedError As String = String.Format("{0}: {1}", _err.Instance, _err.ErrorMessage)
                If _currentErrors.Contains(formattedError) = False Then
                    _stringBuilder.AppendLine(formattedError)
                End If
            Next

            MessageBox.Show(_stringBuilder.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End If

        Return Nothing
    End Function

    ''' <summary> Adds a credential of the type chosen on the add button.</summary>
    Private Sub AddCredential_Click(sender As Object, e As RoutedEventArgs)
        ' The button's `DataContext` holds the credential type to add; the drop-down below
        ' replaces it with the chosen type.
        AddNewCredential(DirectCast(AddCredential.DataContext, Enums.CredentialType))
    End Sub

    ''' <summary> Adds a credential of the type chosen in the drop down list of the add button.</summary>
    Private Sub OtherCredentialTypes_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' Walks up from the clicked element to its `ListBoxItem`. That item's `DataContext`
        ' becomes the button's type, so later clicks on the main button repeat this choice.
        AddCredential.DataContext = CType(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext
        ' Remembered so `ClosePopup` can close the drop-down before the add starts.
        clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of Popup)()
        ClosePopup()
        AddCredential_Click(sender, e)
    End Sub

    ''' <summary> Deletes the selected credential after the user confirms it.
    ''' </summary>

    Private Sub DeleteCredential_Click(sender As Object, e As RoutedEventArgs) Handles DeleteCredential.Click

        If SelectedCredential IsNot Nothing Then
            Try
                ' Text shown in the confirmation: card number alone when the name is Nothing,
                ' otherwise "number - name".
                Dim credentialName As String = String.Format(If(SelectedCredential.Name Is Nothing, "{0}", "{0} - {1}"), SelectedCredential.CardNumber, SelectedCredential.Name)

                If HelperFunctions.ConfirmDelete(Utils.GetResource("Credential"), credentialName, Nothing, True) Then

                    ' While set, the collection handler neither warns about another user's delete
                    ' nor, through the setter, blocks reselection on validation errors.
                    _deletingCredential = True
                    _person.Credentials.Remove(SelectedCredential)
                    _deletingCredential = False
                End If
            Catch ex As SecurityException
                Dim caption As String = Utils.GetResource("Credential")
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToDelete", Nothing), caption)
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ' Unexpected errors are logged in full, but the user sees only a generic delete
                ' message.
                ErrorManagement.LogError(ex.ToString)
                MessageBox.Show(CStr(LocalizationExtension.GetResource("DeleteError", Nothing)), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Clones the credential bound to the clicked button.
    ''' </summary>

    Private Sub CloneCredential_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CloneCredential.Click
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If
        Dim _currentErrors As New List(Of String)
        Dim _valvivioValidationErrors As New List(Of ValvivioValidationError)
        ' Uses the same validation gate as `AddNewCredential`: the displayed credential must be
        ' valid before a clone is added.
        If CredentialInfo.DataContext Is Nothing OrElse TypeOf (CredentialInfo.DataContext) Is Person OrElse (ValidateCardNumber(_currentErrors) AndAlso CType(CredentialInfo.DataContext, Credential).Validate(_valvivioValidationErrors)) Then


            Try
                _addingCredential = True
                ' The clone keeps the source credential's type and card format; the source is the
                ' credential bound to the clicked button.
                Dim _type As CredentialType = CType(sender.DataContext, Credential).Type
                Dim _format As CardFormat = CType(sender.DataContext, Credential).CardFormat
                ' `_addingCredential` makes `CredentialCollectionChanged` select the clone once it
                ' is added.
                _person.Credentials.AddClone(sender.DataContext, _type, _format)
                _addingCredential = False
            Catch ex As SecurityException
                Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), caption)
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValidationException
                Dim caption As String = LocalizationExtension.GetEnumResource("Credential", Nothing)
                MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        Else
            ValidationHelper.RevalidateBindings(CredentialInfo, _valvivioValidationErrors)

            Dim _stringBuilder As New StringBuilder
            For Each _err As String In _currentErrors
                _stringBuilder.AppendLine(_err)
            Next

            For Each _err As ValvivioValidationError In _valvivioValidationErrors
                Dim formattedError As String = String.Format("{0}: {1}", _err.Instance, _err.ErrorMessage)
                If _currentErrors.Contains(formattedError) = False Then
                    _stringBuilder.AppendLine(formattedError)
                End If
            Next

            MessageBox.Show(_stringBuilder.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    ''' <summary>
    ''' Handles cloning a credential and changing the CredentialType of the cloned credential.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub CloneAs_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

            Return
        End If
        ' The popup is closed before validation, so an error message never appears over the open
        ' drop-down.
        clickSenderPopup = CType(sender, FrameworkElement).ParentOfType(Of Popup)()
        ClosePopup()
        Dim _currentErrors As New List(Of String)
        Dim _valvivioValidationErrors As New List(Of ValvivioValidationError)
        If CredentialInfo.DataContext Is Nothing OrElse TypeOf (CredentialInfo.DataContext) Is Person OrElse (ValidateCardNumber(_currentErrors) AndAlso CType(CredentialInfo.DataContext, Credential).Validate(_valvivioValidationErrors)) Then
            Try
                _addingCredential = True
                ' The target type comes from the clicked list item's `DataContext`, in the same
                ' way as the add drop-down.
                Dim _type As Enums.CredentialType = CType((CType(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext), Enums.CredentialType)
                Dim _format As CardFormat = Nothing
                ' A BEST clone needs a card format from the dialog, with all formats offered.
                ' Cancelling it means no clone is added.
                If _type = CredentialType.BEST Then
                    _format = GetSelectedCardFormat(False)
                    If _format IsNot Nothing Then
                        _person.Credentials.AddClone(sender.DataContext, _type, _format)
                    End If
                Else
                    _person.Credentials.AddClone(sender.DataContext, _type, _format)
                End If
                _addingCredential = False
            Catch ex As ValidationException
                Dim caption As String = LocalizationExtension.GetEnumResource("Credential", Nothing)
                MessageBox.Show(ex.Message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As SecurityException
                Dim caption As String = CStr(LocalizationExtension.GetResource("Credential", Nothing))
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToAdd", Nothing), caption)
                MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

            End Try
        Else
            ValidationHelper.RevalidateBindings(CredentialInfo, _valvivioValidationErrors)

            Dim _stringBuilder As New StringBuilder
            For Each _err As String In _currentErrors
                _stringBuilder.AppendLine(_err)
            Next

            For Each _err As ValvivioValidationError In _valvivioValidationErrors
                Dim formattedError As String = String.Format("{0}: {1}", _err.Instance, _err.ErrorMessage)
                If _currentErrors.Contains(formattedError) = False Then
                    _stringBuilder.AppendLine(formattedError)
                End If
            Next

            MessageBox.Show(_stringBuilder.ToString, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

#End Region

#Region "Photos"
    ''' <summary>
    ''' Changing the selected index is all this overload does here.
    ''' </summary>
    Private Sub RefreshPhotoBinding(index As Integer)
        PhotoSelector.SelectedIndex = index
    End Sub

    ''' <summary>
    ''' Rebuilds the photo binding each time, choosing between a specific photo object and the
    ''' person's `DefaultPhoto` path.
    ''' </summary>
    Private Sub RefreshPhotoBinding()
        Dim photoConverter As New PersonBitmapImageConverter
        Dim photoBinding As New Binding
        photoBinding.UpdateSourceTrigger = UpdateSourceTrigger.PropertyChanged
        photoBinding.Converter = photoConverter
        Dim selectedIndex As Integer = PhotoSelector.SelectedIndex
        Dim currentBinding As Binding = BindingOperations.GetBinding(DisplayPhoto, Image.SourceProperty)

        If _person IsNot Nothing Then
            ' A specific photo is bound only when the selection differs from the default photo,
            ' the index is valid, and the person has more than one photo. For example, with 3
            ' photos and index 2 selected on a non-default photo, the source is `Photos(2)`; any
            ' other case binds `DefaultPhoto`.
            If _person.DefaultPhoto IsNot Nothing AndAlso Not _person.DefaultPhoto.Equals(PhotoSelector.SelectedItem) AndAlso selectedIndex >= 0 AndAlso _person.Photos.Count > 1 Then
                photoBinding.Source = _person.Photos(selectedIndex)
            Else
                ' A path without a source resolves against the image's `DataContext`.
                photoBinding.Path = New PropertyPath("DefaultPhoto", Nothing)
            End If
        Else
            photoBinding.Source = Nothing
        End If

        ' `SetBinding` replaces whatever binding was on the image before.
        DisplayPhoto.SetBinding(Image.SourceProperty, photoBinding)
        Dim photoExpression As BindingExpression = DisplayPhoto.GetBindingExpression(Image.SourceProperty)
        If photoExpression IsNot Nothing Then
            ' Forces the image to read the new source immediately instead of waiting for a change
            ' notification.
            photoExpression.UpdateTarget()
        End If
    End Sub

#End Region

End Class
