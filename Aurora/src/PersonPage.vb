' Code-behind for a WPF page that edits one person and that person's credentials. It keeps
' autocomplete search text in step with chosen suggestions for three kinds of optional-field rows,
' and it filters the attendee and credential-type lists. It also validates the card-number binding
' group, enrolls the person in or removes them from every site of the current principal, and runs
' mobile BLE credential import and key delivery through modal dialogs. Shared state includes
' _person, the error and deletion flags, the _filterText used by the attendee filter, and a shared
' optional-field collection whose default view is re-sorted item by item. When the person is
' deleted, the page navigates back first, then clears its DataContext, then refreshes the
' CredentialInfo binding.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Mail
Imports System.Security
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Microsoft.Win32
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class PersonPage
    Inherits Page

#Region "Member Variables"

    ''' <summary>
    ''' Person used by the enroll-in-all-sites handlers; both handlers do nothing while it is
    ''' Nothing.
    ''' </summary>
    Private _person As Person
    ''' <summary>
    ''' Set to True by Person_UI_Error when any binding on the page reports a new validation error;
    ''' no handler here sets it back to False.
    ''' </summary>
    Private PersonHasErrors As Boolean
    ''' <summary>
    ''' Set by PersonDeleted once the bound person reports IsDeleted.
    ''' </summary>
    Private PersonIsDeleted As Boolean

    ''' <summary>
    ''' Shared, so every instance of this page sees the same collection; POFVMChanged edits its
    ''' items through the collection's default view so that they re-sort.
    ''' </summary>
    Private Shared _personfieldVMs As ObservableCollection(Of PersonOptionalFieldViewModel)

    ''' <summary>
    ''' Text matched by PossibleAttendeesCVS_Filter against each candidate's lower-cased Name; only
    ''' the name is lowered, so a match needs this text to be lower case already.
    ''' </summary>
    Private _filterText As String

#End Region

#Region "Controls"

    Friend WithEvents Surname As System.Windows.Controls.TextBox
    Friend WithEvents [Type] As System.Windows.Controls.ComboBox
    Friend WithEvents GeneratePIN As System.Windows.Controls.MenuItem

#End Region

#Region "Event Handlers"

    ''' <summary>
    ''' Sorts the visit's attendees by surname, then by given name. Clearing first keeps repeated
    ''' data-context changes from stacking duplicate sort descriptions. The sort is set on the
    ''' collection's default view, so other bindings that use the default view of the same
    ''' collection see it too.
    ''' </summary>
    Private Sub Attendees_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        Dim Visit As Visit = TryCast(e.NewValue, Visit)
        If Visit IsNot Nothing Then
            If Visit.Attendees IsNot Nothing Then
                Dim defaultView = System.Windows.Data.CollectionViewSource.GetDefaultView(Visit.Attendees)
                defaultView.SortDescriptions.Clear()
                defaultView.SortDescriptions.Add(New SortDescription("Surname", ListSortDirection.Ascending))
                defaultView.SortDescriptions.Add(New SortDescription("GivenName", ListSortDirection.Ascending))
            End If
        End If
    End Sub

    Private Sub OptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' When a suggestion is picked, copies the selected item into SearchText so the box shows the
    ''' chosen value. The copy is skipped when the selection already equals the row's
    ''' OptionalFieldValue. For example, if the row holds "Blue" and "Green" is picked, SearchText
    ''' becomes "Green"; picking "Blue" leaves it alone.
    ''' </summary>
    Private Sub OptionalFieldTextBox_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        Dim autoComplete As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)
        If autoComplete IsNot Nothing Then
            Dim rowItem As PersonOptionalFieldViewModel = TryCast(autoComplete.DataContext, PersonOptionalFieldViewModel)
            If rowItem IsNot Nothing Then
                If autoComplete.SelectedItem IsNot Nothing Then
                    ' Reading SelectedItemProperty gives the same value as SelectedItem; the <>
                    ' test on Object values is a late-bound comparison.
                    Dim currentSearchTextValue As Object = autoComplete.GetValue(RadAutoCompleteBox.SelectedItemProperty)
                    If currentSearchTextValue <> rowItem.OptionalFieldValue Then
                        autoComplete.SetValue(RadAutoCompleteBox.SearchTextProperty, currentSearchTextValue)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the row's existing values when the box gains focus, so suggestions are current before
    ''' the user types; sender's DataContext is read late-bound.
    ''' </summary>
    Private Sub OptionalFieldTextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim rowItem As PersonOptionalFieldViewModel = TryCast(sender.DataContext, PersonOptionalFieldViewModel)
        If rowItem IsNot Nothing Then
            rowItem.GetExistingValues()
        End If
    End Sub

    Private Sub SiteOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Same flow as the person optional-field handler, but for site optional-field rows.
    ''' </summary>
    Private Sub SiteOptionalFieldTextBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim autoComplete As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)
        If autoComplete IsNot Nothing Then
            Dim rowItem As PersonSiteOptionalFieldViewModel = TryCast(autoComplete.DataContext, PersonSiteOptionalFieldViewModel)
            If rowItem IsNot Nothing Then
                If autoComplete.SelectedItem IsNot Nothing Then
                    Dim currentSearchTextValue As Object = autoComplete.GetValue(RadAutoCompleteBox.SelectedItemProperty)
                    If currentSearchTextValue <> rowItem.OptionalFieldValue Then
                        autoComplete.SetValue(RadAutoCompleteBox.SearchTextProperty, currentSearchTextValue)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the site row's existing values on focus, in the same way as the person
    ''' optional-field rows.
    ''' </summary>
    Private Sub SiteOptionalFieldTextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim rowItem As PersonSiteOptionalFieldViewModel = TryCast(sender.DataContext, PersonSiteOptionalFieldViewModel)
        If rowItem IsNot Nothing Then
            rowItem.GetExistingValues()
        End If
    End Sub

    ''' <summary>
    ''' Finds the preview row through e.Source rather than sender, then loads its existing values.
    ''' </summary>
    Private Sub PreviewOptionalFieldTextBox_GotFocus(sender As Object, e As RoutedEventArgs)
        Dim autoCompleteBox As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)
        Dim viewModel As PreviewOptionalFieldViewModel = TryCast(autoCompleteBox.DataContext, PreviewOptionalFieldViewModel)
        If viewModel IsNot Nothing Then
            viewModel.GetExistingValues()
        End If
    End Sub

    Private Sub PreviewOptionalFieldTextBox_LostFocus(sender As Object, e As RoutedEventArgs)
    End Sub

    ''' <summary>
    ''' Same as the other selection handlers, except that the preview row's current value is held in
    ''' Value, not OptionalFieldValue.
    ''' </summary>
    Private Sub PreviewOptionalFieldTextBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim autoComplete As RadAutoCompleteBox = TryCast(e.Source, RadAutoCompleteBox)
        If autoComplete IsNot Nothing Then
            Dim rowItem As PreviewOptionalFieldViewModel = TryCast(autoComplete.DataContext, PreviewOptionalFieldViewModel)
            If rowItem IsNot Nothing Then
                If autoComplete.SelectedItem IsNot Nothing Then
                    Dim currentSearchTextValue As Object = autoComplete.GetValue(RadAutoCompleteBox.SelectedItemProperty)
                    If currentSearchTextValue <> rowItem.Value Then
                        autoComplete.SetValue(RadAutoCompleteBox.SearchTextProperty, currentSearchTextValue)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rejects a candidate who is already an attendee, or who fails a non-blank filter; otherwise
    ''' e.Accepted keeps its default. For example, with filter "smi", "John Smith" is accepted
    ''' because "john smith" contains "smi", unless he is already in Attendees.
    ''' </summary>
    Private Sub PossibleAttendeesCVS_Filter(sender As Object, e As FilterEventArgs)
        If Attendees.Items.Contains(e.Item) OrElse (Not String.IsNullOrWhiteSpace(_filterText) AndAlso Not (CType(e.Item, Person).Name.ToLower.Contains(_filterText))) Then
            e.Accepted = False
        End If
    End Sub

    Private Sub ListBox_Loaded(sender As Object, e As RoutedEventArgs)
        ' Refreshing the view re-runs the filter against the current Attendees and _filterText;
        ' FindResource searches upward from the list box for the resource.
        CType(sender.FindResource("PossibleAttendeesCVS"), CollectionViewSource).View.Refresh()
    End Sub

#Region "Credential Field Validation"

    ''' <summary>
    ''' Validates only once focus has left the whole CardNumberDetails panel, so moving between its
    ''' own fields does not trigger validation. Passing Nothing means errors show through Validation
    ''' only and are not collected.
    ''' </summary>
    Private Sub CardNumberDetails_LostFocus(sender As Object, e As RoutedEventArgs)
        'not sure if LostFocus is necessary - the ValidateCardNumber function already validates by checking for empty strings - leaving this here for now.

        If Not CardNumberDetails.IsKeyboardFocusWithin Then
            ValidateCardNumber(Nothing)
        End If

    End Sub

    ''' <summary>
    ''' Returns True and commits the group only when validation leaves no errors on
    ''' CardNumberDetails. Otherwise it appends the first error's content to errorMessages when a
    ''' list is given.
    ''' </summary>
    Private Function ValidateCardNumber(errorMessages As List(Of String)) As Boolean
        Dim Valid As Boolean = False

        CType(CardNumberDetails.BindingGroup.ValidationRules(0), CardNumberValidationRule).OwnerParent = CardNumberDetails 'need to keep track of the owning element so that we can locate it in the visual tree later for use in other validation rules

        ' Clears marks left by an earlier run, so the GetErrors count below reflects only this
        ' validation.
        For Each binding In CardNumberDetails.BindingGroup.BindingExpressions
            Validation.ClearInvalid(binding)
        Next

        ' Runs the rules without writing to the source, so a failing value does not reach the
        ' bound object; CommitEdit writes only after every rule passes.
        CardNumberDetails.BindingGroup.ValidateWithoutUpdate()

        If Validation.GetErrors(CardNumberDetails).Count = 0 Then
            CardNumberDetails.BindingGroup.CommitEdit()
            Valid = True
        Else
            If errorMessages IsNot Nothing Then
                ' Only the first error is reported: two failing rules give one message.
                errorMessages.Add(CStr(Validation.GetErrors(CardNumberDetails)(0).ErrorContent))
            End If
        End If

        Return Valid
    End Function

#End Region

#Region "Person Site Sync"

    ''' <summary>
    ''' Sends each of the person's credentials to the site's settings through PersonSync, one call
    ''' per credential. It refuses, with an error box, while the person has unsaved changes.
    ''' sender's DataContext is read late-bound.
    ''' </summary>
    Private Sub SyncPerson(sender As Object, e As RoutedEventArgs)
        Dim Parent As PersonSiteViewModel = TryCast(sender.datacontext, PersonSiteViewModel)
        If Parent IsNot Nothing Then
            If Not Parent.Person.WasModified Then
                For Each Cred In Parent.Person.Credentials
                    Parent.Settings.PersonSync(Cred)
                Next
            Else
                ' Given name and surname are passed as the first and second format arguments of
                ' the localized message.
                MessageBox.Show(String.Format(GetResource("PersonBeingModified", Nothing), Parent.Person.GivenName, Parent.Person.Surname), GetResource("PersonSiteSync", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Only Added actions touch the flag; Removed actions are ignored, so once set it stays set.
    ''' </summary>
    Private Sub Person_UI_Error(sender As Object, e As ValidationErrorEventArgs)
        If e.Action = ValidationErrorEventAction.Added Then
            PersonHasErrors = True
        End If
    End Sub

    Private Sub PersonPropertyChangedHandler(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "IsDeleted" Then 'currently just the Person.IsDeleted property
            PersonDeleted()
        End If

    End Sub

    ''' <summary>
    ''' Marks the page as holding a deleted person. When the page is hosted in navigation, it
    ''' informs the user and goes back. The DataContext is cleared whether or not navigation
    ''' happened.
    ''' </summary>
    Private Sub PersonDeleted()

        PersonIsDeleted = True

        If Me.NavigationService IsNot Nothing Then
            MessageBox.Show(GetResource("PersonDeletedMessage", Nothing), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
            Me.NavigationService.GoBack()
        End If

        ' Detaches every inherited binding from the deleted person.
        Me.DataContext = Nothing

        BindingOperations.GetBindingExpressionBase(CredentialInfo, FrameworkElement.DataContextProperty).UpdateTarget() 'rather than trying to deal with controls trying to bind to deleted items (which throws an error) - just force them to refresh
    End Sub


    Private Sub POFVMChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "OptionalFieldName" Then 'forces sort order based on OptionalFieldName  - if it changes need to do this.
            ' Editing and committing one item through IEditableCollectionView makes the view
            ' re-place that item under the current sort, without a full Refresh.
            Dim cvs As IEditableCollectionView = CollectionViewSource.GetDefaultView(_personfieldVMs)
            cvs.EditItem(sender)
            cvs.CommitEdit()
        End If
    End Sub

    Private Sub CredentialSiteEnrollment_Checked(sender As Object, e As RoutedEventArgs)
        ' OriginalSource and its parent are accessed late-bound; FindName runs in the parent's
        ' name scope.
        Dim Parent = (e.OriginalSource.parent)
        Dim Expander As Expander = TryCast(Parent.FindName("SiteEnrollmentExpander"), Expander) 'a bit fancy  - gets the Expander Control for the DetailsPresenter of the current grid row even if it is disconnected from the visual tree.

        If Expander IsNot Nothing Then
            Expander.IsExpanded = True
        End If
    End Sub

#Region "StatusComboBox"
    Private Sub Status_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    End Sub
#End Region

#Region "Credential TypeComboBox"

    ''' <summary>
    ''' Filters the credential-type list; every type other than the three listed cases is always
    ''' accepted.
    ''' </summary>
    Private Sub CredentialTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
        Select Case CType(TryCast(e.Item, [Enum]), CredentialType)
            Case CredentialType.SymelorIntegratedCredential17Byte
                ' Symelor Mifare is offered only in integrated mode, MobileBLE only when the RSA
                ' key exists, and CYVORIA only under a CYVORIA licence.
                e.Accepted = ApplicationSettings.AppSettings.SymelorIntegratedMode
            Case CredentialType.MobileBLE
                e.Accepted = ApplicationSettings.AppSettings.RSAKeyExists
            Case CredentialType.CYVORIA
                e.Accepted = SoftwareRegistration.IsCYVORIALicense
            Case Else
                e.Accepted = True
        End Select
    End Sub

    ''' <summary>
    ''' Filters the transfer credential-type list; the integrated 17-byte type follows the same
    ''' integrated-mode setting as the main list.
    ''' </summary>
    Private Sub TransCredentialTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
        Select Case CType(TryCast(e.Item, [Enum]), CredentialType)
            Case CredentialType.SymelorIntegratedCredential17Byte
                e.Accepted = ApplicationSettings.AppSettings.SymelorIntegratedMode
            ' The transfer type list never offers MobileBLE or CYVORIA.
            Case CredentialType.MobileBLE, CredentialType.CYVORIA
                e.Accepted = False
            Case Else
                e.Accepted = True
        End Select
    End Sub

#End Region

#Region "Enroll In All Sites Checkbox"

    ''' <summary>
    ''' Enrolls the person in, or removes them from, every site of the current principal, depending
    ''' on the checkbox's new state. It acts only when the grid is enabled and a person is loaded.
    ''' The Using block ends the wait cursor even when an exception escapes.
    ''' </summary>
    Private Sub EnrollInAllSitesCheckBox_Click(sender As Object, e As RoutedEventArgs)

        Dim Senderobj As CheckBox = CType(sender, CheckBox)
        ' IsChecked.Value throws if the checkbox is indeterminate, so this handler expects only a
        ' checked or unchecked state.
        Dim IsChecked As Boolean = Senderobj.IsChecked.Value

        Using New WaitCursor
            If SiteEnrolmentGridView.IsEnabled Then
                If _person IsNot Nothing Then
                    ' Assumes the current principal is a ValvivioPrincipal. Any other
                    ' principal makes this cast throw.
                    For Each Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
                        ' ArgumentException for a site is ignored and the loop continues. Any
                        ' other exception is logged, shown as AddError or DeleteError according to
                        ' the checkbox, and stops the loop. Earlier sites stay changed: with three
                        ' sites where the second fails, the first stays enrolled and the third is
                        ' not tried.
                        If IsChecked Then
                            Try
                                _person.EnrollInSite(Site)
                            Catch ex As ArgumentException
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                If Senderobj.IsChecked.GetValueOrDefault(False) Then
                                    MessageBox.Show(GetResource("AddError", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                Else
                                    MessageBox.Show(GetResource("DeleteError", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                                Exit For
                            End Try
                        Else
                            Try
                                _person.RemoveFromSite(Site)
                            Catch ex As ArgumentException
                            Catch ex As Exception
                                ErrorManagement.LogError(ex.ToString)
                                If Senderobj.IsChecked.GetValueOrDefault(False) Then
                                    MessageBox.Show(GetResource("AddError", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                Else
                                    MessageBox.Show(GetResource("DeleteError", Nothing), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                                End If
                                Exit For
                            End Try
                        End If
                    Next
                End If

            End If
        End Using

    End Sub

    ''' <summary>
    ''' Each time the checkbox becomes visible, binds it to _person and re-reads IsChecked, so it
    ''' reflects the person's current enrollments.
    ''' </summary>
    Private Sub EnrollInAllSitesCheckBox_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
        If CType(sender, CheckBox).IsVisible Then
            ' The TypeOf check keeps the checkbox from binding when the principal is not a
            ' ValvivioPrincipal.
            If _person IsNot Nothing AndAlso TypeOf (System.Threading.Thread.CurrentPrincipal) Is ValvivioPrincipal Then
                EnrollInAllSitesCheckBox.DataContext = _person
                Dim TargetExpression = BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox, ToggleButton.IsCheckedProperty)
                If TargetExpression IsNot Nothing Then TargetExpression.UpdateTarget()
            End If
        End If
    End Sub

    Private Sub SiteSelectionChange_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        'force an update of IsChecked behavior on enroll in all sites.
        Dim TargetExpression = BindingOperations.GetBindingExpressionBase(EnrollInAllSitesCheckBox, ToggleButton.IsCheckedProperty)
        ' The binding may be absent, so the update runs only when an expression exists.
        If TargetExpression IsNot Nothing Then TargetExpression.UpdateTarget()
    End Sub

    ''' <summary>
    ''' The site-selection command can always run.
    ''' </summary>
    Private Sub SiteSelectionChange_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

#End Region

    ''' <summary>
    ''' CanExecute keeps its default of False unless an RSA key exists and the element's DataContext
    ''' is a mobile BLE credential; OriginalSource must be a FrameworkElement.
    ''' </summary>
    Private Sub OpenMobileBLECredentialsFile_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        Dim Credential As Credential = TryCast(CType(e.OriginalSource, FrameworkElement).DataContext, Credential)
        If ApplicationSettings.AppSettings.RSAKeyExists AndAlso Credential IsNot Nothing AndAlso Credential.Type = CredentialType.MobileBLE Then e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Lets the user pick an encrypted credential file, decrypts it, and shows a selection dialog.
    ''' It then copies the chosen credential's OemInfo and registration key into the bound
    ''' credential and refreshes two visibility bindings.
    ''' </summary>
    Private Sub OpenMobileBLECredentialsFile_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim Credential As Credential = TryCast(CType(e.OriginalSource, FrameworkElement).DataContext, Credential)
        If Credential IsNot Nothing AndAlso Credential.Type = CredentialType.MobileBLE Then
            Dim FileDialog As New OpenFileDialog
            FileDialog.DefaultExt = ".kbmc"
            FileDialog.Filter = "Valvivio BLE Mobile Credential (.kbmc)|*.kbmc"
            Dim result As Boolean = FileDialog.ShowDialog
            If result Then
                Dim MobileBLECredentialFile As MobileBLECredentialFile = Nothing
                Try
                    ' InvalidDataException shows its own message and any other failure shows a
                    ' generic one; both leave before any dialog opens.
                    MobileBLECredentialFile = MobileBLECredentialFile.DecryptMobileBLECredentialFile(FileDialog.FileName)
                Catch ex As IO.InvalidDataException
                    MessageBox.Show(ex.Message, AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                Catch ex As Exception
                    MessageBox.Show(GetResource("MobileBLEFileError", Nothing), AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
                    Exit Sub
                End Try

                Dim SelectionVM As New MobileBLESelectionViewModel(MobileBLECredentialFile)
                Dim Dialog As New ValvivioDialogWindow With {
                    .DataContext = SelectionVM
                }

                ' Each call builds a new ResourceDictionary from the pack URI and takes the named
                ' style from it.
                Dialog.Style = New ResourceDictionary With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }.Item("MobileBLESelectionStyle")
                SelectionVM.ParentVisual = Dialog
                Dialog.Title = AssemblyProduct
                Dialog.ShowDialog()

                ' The outer test lets a Nothing or True result through, but the inner HasValue
                ' test means values are copied only for True. Cancel (False) and a window closed
                ' with no result both leave the credential unchanged.
                Dim results? As Boolean = Dialog.DialogResult
                If Not results.HasValue OrElse results.Value Then
                    If SelectionVM.SelectedCredential IsNot Nothing Then
                        If results.HasValue Then

                            Try
                                Try
                                    ' Number is set before RegistrationKey. If the first
                                    ' setter throws, the key is left unchanged and only the
                                    ' message is shown.
                                    Credential.Number = SelectionVM.SelectedCredential.OemInfo
                                    Credential.RegistrationKey = SelectionVM.SelectedCredential.RegistrationKey
                                Catch ex As Exception
                                    MessageBox.Show(ex.Message, AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                End Try
                            Finally
                                ' Runs whether or not a setter threw, so both panels' visibility
                                ' is re-read from the credential's current state.
                                CardNumberDetails.GetBindingExpression(VisibilityProperty).UpdateTarget()
                                MobileBLEPanel.GetBindingExpression(VisibilityProperty).UpdateTarget()
                            End Try

                        End If

                    End If
                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Enabled only for a mobile BLE credential that has already been saved, which means it is not
    ''' IsNew.
    ''' </summary>
    Private Sub SendToPhone_CanExecute(sender As Object, e As Windows.Input.CanExecuteRoutedEventArgs)
        If SelectedCredential IsNot Nothing AndAlso SelectedCredential.Type = CredentialType.MobileBLE AndAlso Not SelectedCredential.IsNew Then
            e.CanExecute = True
        End If
    End Sub

    ''' <summary>
    ''' After the user confirms the first dialog, either shows the upper-cased registration key in a
    ''' second window or emails it to the person.
    ''' </summary>
    Private Sub SendToPhone_Executed(sender As Object, e As Windows.Input.ExecutedRoutedEventArgs)
        Dim VM As New MobileBLESendToPhoneViewModel
        Dim Dialog As New ValvivioDialogWindow With {
            .DataContext = VM
        }
        Dialog.Style = New ResourceDictionary With {
            .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
        }.Item("MobileBLESendToPhoneStyle")
        VM.ParentVisual = Dialog
        Dialog.Title = AssemblyProduct
        Dialog.ShowDialog()

        If Dialog.DialogResult.GetValueOrDefault Then
            Dim Key As String = SelectedCredential.RegistrationKey.ToUpper
            If VM.ShowKey Then
                Dim KeyDialog As New ValvivioDialogWindow
                Dim VM2 As New MobileBLEShowKeyViewModel(Key)
                KeyDialog.DataContext = VM2
                KeyDialog.Style = New ResourceDictionary With {
                    .Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                }.Item("MobileBLEShowKeyStyle")
                KeyDialog.Title = AssemblyProduct
                ' Show is non-modal, so this handler returns while the key window stays open.
                KeyDialog.Show()
            Else
                Try
                    ' The person comes from the page's DataContext, and their name and the key
                    ' fill the localized body's format arguments.
                    Dim Person As Person = TryCast(Me.DataContext, Person)
                    Dim Subject As String = Utils.GetResource("MobileBLEEmailSubject")
                    Dim Body As String = String.Format(Utils.GetResource("MobileBLEEmailBody"), Person.Name, Key)
                    Dim Recipients As New List(Of String)
                    Dim personEmail As String = Person.Email
                    ' A blank or whitespace-only address counts as no address, so the user is
                    ' asked for one instead.
                    If personEmail IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(personEmail) Then
                        Recipients.Add(personEmail)
                    End If
                    If Recipients.Count > 0 Then
                        ' A False return from SendEmail shows CouldNotSendEmail; an exception
                        ' anywhere in this block shows its own message instead.
                        If Not ApplicationSettings.SMTP.SendEmail(Recipients.ToArray, Subject, Body, Nothing, False) Then
                            MessageBox.Show(String.Format(Utils.GetResource("CouldNotSendEmail"), Person.Name), AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        End If
                    Else
                        MessageBox.Show(String.Format(Utils.GetResource("MobileBLENoEmail"), Person.Name), AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                        ' Moves focus to the email field so an address can be entered.
                        EmailAddress.Focus()
                    End If

                Catch ex As Exception
                    MessageBox.Show(ex.Message, AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                End Try
            End If
        End If
    End Sub

#End Region

#Region " Generate PIN "

    ''' <summary>
    ''' Generates a PIN for the menu item's credential. A SecurityException shows its own message
    ''' without logging; any other exception is logged and a generic message is shown.
    ''' </summary>
    Private Sub GeneratePIN_Click(sender As Object, e As RoutedEventArgs)
        Dim Credential As Credential = TryCast(sender.DataContext, Credential)

        If Credential IsNot Nothing Then
            Try
                Credential.GeneratePIN()
            Catch ex As SecurityException
                Dim Caption As String = GetResource("Credential", Nothing)
                MessageBox.Show(ex.Message, Caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                ErrorManagement.LogError(ex.ToString)
                Dim Caption As String = GetResource("Credential", Nothing)
                MessageBox.Show(GetResource("GeneratePINError", Nothing), Caption, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Encodes a magnetic-stripe card for the credential row's site settings. The format is checked
    ''' before the unsaved state, so an unsaved credential with a non-magnetic format gets the
    ''' unsupported-format message.
    ''' </summary>
    Private Sub EncodeCard_Click(sender As Object, e As RoutedEventArgs)

        Dim btn = CType(sender, Button)
        Dim CVM = CType(btn.DataContext, CredentialSiteViewModel)
        Dim Credential = CVM.Credential
        Dim Format = CVM.Credential.CardFormat
        If Format Is Nothing OrElse Format.FormatType <> CardFormatTypes.MagneticStripe Then
            MessageBox.Show(GetResource("EncodeUnsupportedFormat", Nothing), GetResource("EncodeCard", Nothing))
        ElseIf Credential.WasModified Then
            MessageBox.Show(GetResource("EncodeCardSaveRequired", Nothing), GetResource("EncodeCard", Nothing))
        Else
            Dim Settings = CVM.CredentialSettingsBySite
            Dim Dialog As New ValvivioDialogWindow
            ' The dictionary's source is assigned only when it is not already set, so repeated
            ' clicks reuse it.
            If stylesDictionary.Source Is Nothing Then
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If
            Dim encodeMagneticCard As New EncodeMagneticCard
            encodeMagneticCard.CredentialSettingsBySite = Settings
            encodeMagneticCard.Margin = New Thickness(10)
            Dialog.Content = encodeMagneticCard
            Dialog.Title = GetResource("EncodeCard", Nothing)
            ' SizeToContent is set to Manual so the window keeps this fixed 500 by 400 size.
            Dialog.Height = 400
            Dialog.Width = 500
            Dialog.SizeToContent = SizeToContent.Manual
            Dialog.ShowDialog()
            ' Disposes the encoder after the modal dialog closes, then refreshes the row so its
            ' encoding details reflect any card written.
            encodeMagneticCard.Dispose()
            CVM.RefreshEncodingDetails()
        End If
    End Sub
End Class
