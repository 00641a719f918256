' Code-behind for the person page covering card printing, moving between people in a paged list,
' confirming unsaved changes, and scanning a driver's license into the current person. Most
' handlers read the shared `_person` and `SelectedCredential` state from the rest of the class and
' either open a modal preview dialog or change `_person` directly. Navigation and exit go through
' ConfirmExit, which can save, discard or cancel before the paging view moves. Choosing a scan
' type closes its drop-down and then queues the matching scan on the dispatcher, so the scan
' starts after the selection UI has settled.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports Valvivio.DAL.AccessControl.Extensions
Imports Valvivio.Common
Imports Valvivio.CredentialInterfaces.ScreenScrapers
Imports Valvivio.DAL
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.DAL.Extensions
Imports Valvivio.Data
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Valvivio.ThirdParty
Imports Valvivio.ThirdParty.CSSN
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

Partial Public Class PersonPage
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged
    Private _dialogStylesDictionary As New ResourceDictionary

    ''' <summary>
    ''' Set to True only while ConfirmExit calls RejectChanges on the person, then set back to
    ''' False.
    ''' </summary>
    Private _deletingCredential As Boolean = False
    Private _addingCredential As Boolean = False

    Private _isDragging As Boolean = False

    ''' <summary>
    ''' Filled with the dialog style resource on the first print request, then reused by both print
    ''' handlers.
    ''' </summary>
    Private stylesDictionary As ResourceDictionary = New ResourceDictionary()

    Public Sub New()
        InitializeComponent()

        ' A principal that is not a ValvivioPrincipal makes this cast throw. Each site's
        ' OptionalFields must be an MTObservableCollection, or the DirectCast throws.
        For Each s As Site In CType(Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            ' Sites without optional fields are skipped, so only sites that have a collection
            ' raise preview updates when their fields change.
            If s.OptionalFields IsNot Nothing Then
                AddHandler DirectCast(s.OptionalFields, HelperClasses.MTObservableCollection(Of OptionalField)).CollectionChanged, AddressOf UpdatePreviewOptionalFields
            End If
        Next

        ' Only view models already in `_personfieldVMs` when the page is built get this handler
        ' here.
        For Each pofvm As PersonOptionalFieldViewModel In _personfieldVMs
            AddHandler pofvm.PropertyChanged, AddressOf POFVMChanged
        Next

        ' The database check only warns; construction continues, and navigation and scanning test
        ' `CanConnect` again before they touch data.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub RemovePreviewOptionalField(sender As Object, e As RoutedEventArgs)
        ' The sender's DataContext must be a `PreviewOptionalFieldViewModel`, as it is for a
        ' button inside a templated preview item; any other DataContext makes the cast throw.
        Dim PreviewOptionalFieldVM As PreviewOptionalFieldViewModel = CType(CType(sender, FrameworkElement).DataContext, PreviewOptionalFieldViewModel)
        Dim PreviewOptionalField As PreviewOptionalField = PreviewOptionalFieldVM.PreviewOptionalField
        If HelperFunctions.ConfirmInstantDelete(CStr(LocalizationExtension.GetResource("PreviewOptionalField", Nothing)), PreviewOptionalField.OptionalField.Name, Nothing) Then
            ' The removal goes to the current principal's own preference list, so the change
            ' follows the signed-in user and not the person shown.
            CType(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.PreviewOptionalFields.Remove(PreviewOptionalField)
        End If
    End Sub

    Private Sub PrintCredential_Click(sender As Object, e As RoutedEventArgs)
        ' Printing is refused until a person is loaded and has no unsaved edits, so the preview
        ' only shows saved data.
        If _person Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("PleaseSelectCredential", Nothing)), CStr(LocalizationExtension.GetResource("Credential", Nothing)))
        ElseIf _person.WasModified Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SaveRequiredBeforePrint", Nothing)), CStr(LocalizationExtension.GetResource("Credential", Nothing)))
        Else
            Dim sdw = New ValvivioDialogWindow()
            ' The style resource is loaded once, on the first print, and the same dictionary
            ' serves later dialogs.
            If stylesDictionary.Source Is Nothing Then
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If
            Dim model As CardPrintPreviewViewModel
            ' With a credential selected, the preview is for that credential; otherwise the model
            ' is built from the person alone.
            If SelectedCredential IsNot Nothing Then
                model = New CardPrintPreviewViewModel(_person, SelectedCredential)
            Else
                model = New CardPrintPreviewViewModel(_person)
            End If
            sdw.DataContext = model
            sdw.Title = CStr(LocalizationExtension.GetResource("PrintCredential", Nothing))
            sdw.Style = DirectCast(stylesDictionary("CardPrintPreview"), Style)
            sdw.Height = 768
            sdw.Width = 500
            ' The size is fixed at 500 by 768 and Manual sizing stops the dialog from shrinking or
            ' growing to fit the card layout.
            sdw.SizeToContent = SizeToContent.Manual
            sdw.ShowDialog()
        End If
    End Sub

    Private Sub PrintCredential_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Dim visit As Visit = Nothing
        Dim attendee As Person = Nothing
        ' The command parameter must be an `AttendeeVisitPrintInfo`; any other parameter, or none,
        ' leaves attendee as Nothing and gives the "select a person" error.
        Dim apvp As AttendeeVisitPrintInfo = TryCast(e.Parameter, AttendeeVisitPrintInfo)
        If apvp IsNot Nothing Then
            attendee = apvp.Attendee
            visit = apvp.Visit
        End If
        ' The checks run in order: a missing attendee, then unsaved attendee edits, then a missing
        ' visit. Only the first failing check is reported.
        If attendee Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("PleaseSelectPerson", Nothing)), CStr(LocalizationExtension.GetResource("PrintVisitor", Nothing)))
        ElseIf attendee.WasModified Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SaveRequiredBeforePrint", Nothing)), CStr(LocalizationExtension.GetResource("PrintVisitor", Nothing)))
        ElseIf visit Is Nothing Then
            HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("MustSelectAVisit", Nothing)), CStr(LocalizationExtension.GetResource("PrintVisitor", Nothing)))
        Else
            Dim sdw = New ValvivioDialogWindow()
            If stylesDictionary.Source Is Nothing Then
                stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
            End If
            Dim model As New CardPrintPreviewViewModel(attendee, visit)
            sdw.DataContext = model
            sdw.Title = CStr(LocalizationExtension.GetResource("PrintCredential", Nothing))
            sdw.Style = DirectCast(stylesDictionary("CardPrintPreview"), Style)
            sdw.Height = 768
            sdw.Width = 500
            sdw.SizeToContent = SizeToContent.Manual
            sdw.ShowDialog()
        End If
    End Sub

    Private Sub PrintCredential_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        ' The print command is enabled only for principals in the "CanPrint" role.
        If Thread.CurrentPrincipal.IsInRole("CanPrint") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub PhotoControls_MouseDown(sender As Object, e As MouseButtonEventArgs)
        ' The source is copied on every click, so the popup shows the current photo even after the
        ' photo has changed.
        FullSizeImage.Source = DisplayPhoto.Source
        FullSizeImagePopup.IsOpen = Not FullSizeImagePopup.IsOpen

    End Sub

    Private Sub PreviousPerson_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        ' ConfirmExit may save, discard or cancel. Navigation goes ahead only when it returns True
        ' and the database can be reached.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            ' MoveCurrentToPrevious returns False when it steps past the first item; the cursor is
            ' then put back on the first item and DataContext is left as it was.
            If _pagingSource.MoveCurrentToPrevious() Then
                Me.DataContext = _pagingSource.CurrentItem
            Else
                _pagingSource.MoveCurrentToFirst()
            End If
        End If
    End Sub

    Private Sub PreviousPerson_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If _pagingSource Is Nothing Then
            e.CanExecute = False
        Else
            ' Position 0 is the first person, so the command is disabled there.
            e.CanExecute = _pagingSource.CurrentPosition > 0
        End If
    End Sub

    Private Sub NextPerson_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            If _pagingSource.MoveCurrentToNext() Then
                Me.DataContext = _pagingSource.CurrentItem
            Else
                ' Past the end, the cursor is put back on the last item and the page keeps showing
                ' the current person.
                _pagingSource.MoveCurrentToLast()
            End If
        End If
    End Sub

    Private Sub NextPerson_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If _pagingSource Is Nothing Then
            e.CanExecute = False
        Else
            ' With Count 5, positions 0 to 3 enable the command and position 4, the last, disables
            ' it.
            e.CanExecute = _pagingSource.CurrentPosition < _pagingSource.Count - 1
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the caller may leave the current person, either because nothing needed
    ''' saving, the save worked, or the user chose to discard. Returns False on cancel or a failed
    ''' save.
    ''' </summary>
    Friend Function ConfirmExit() As Boolean
        If _person Is Nothing Then Return True ' Nothing to save
        Dim cardNumberErrors As New List(Of String)
        Dim credentialsModified As Boolean = False
        If _person.Credentials IsNot Nothing Then
            For Each c As Credential In _person.Credentials
                If c.WasModified Then
                    credentialsModified = True
                    Exit For
                End If
            Next
        End If

        ' A prompt is shown when the person was modified, when a modified credential fails card
        ' number validation, or when PersonHasErrors is set. ValidateCardNumber runs only when the
        ' person itself is unmodified and a credential changed. Example: person unmodified, one
        ' credential modified and valid, no errors, so there is no prompt.
        If Not (Not _person.WasModified AndAlso (Not credentialsModified OrElse ValidateCardNumber(cardNumberErrors))) OrElse PersonHasErrors Then
            Dim title As String = CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing))
            Dim message As String = String.Format(LocalizationExtension.GetResource("SaveChangesToQuestion", Nothing), _person.Name)
            Dim result As MessageBoxResult = MessageBox.Show(message, title, MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Select Case result
                Case MessageBoxResult.Yes
                    Try
                        Using New WaitCursor
                            ' Returns the result of Save, so a save that reports failure still
                            ' blocks navigation.
                            Return Save()
                        End Using
                    Catch ex As Exception
                        Dim saveError As String = CStr(LocalizationExtension.GetResource("SaveError", Nothing))
                        ' The full exception is logged before the user sees only the localized
                        ' SaveError text.
                        ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                        MessageBox.Show(saveError, CStr(LocalizationExtension.GetResource("Person", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                        Return False
                    End Try
                Case MessageBoxResult.No
                    Using New WaitCursor
                        _deletingCredential = True
                        _addingCredential = True
                        _person.RejectChanges()
                        _deletingCredential = False
                        _addingCredential = False
                        PersonHasErrors = False
                    End Using

                    ' After the revert, bindings still flagged with errors are pushed from the
                    ' source back to their controls, so invalid text the user typed is replaced by
                    ' the restored values.
                    Dim BindingExpressions As New List(Of BindingExpression)
                    ValidationHelper.GetBindingExpressions(Me, BindingExpressions)

                    For Each BE As BindingExpression In BindingExpressions
                        If BE.HasError Then
                            BE.UpdateTarget()
                        End If
                    Next

                    ' The revert can leave no credential selected; the first credential, if any,
                    ' is selected again.
                    If SelectedCredential Is Nothing AndAlso _person.Credentials IsNot Nothing AndAlso _person.Credentials.Count > 0 Then
                        SelectedCredential = _person.Credentials.Item(0)
                    End If

                    ' A new person has nothing stored to go back to, so it is dropped once its
                    ' changes are discarded.
                    If _person.IsNew Then
                        _person = Nothing
                    End If
                Case Else
                    Return False
            End Select
        Else
            ' When nothing needs saving, an unsaved new person is still discarded, so a blank new
            ' record is never carried forward.
            If _person.IsNew Then
                _person.RejectChanges()
                _person = Nothing
                PersonHasErrors = False
            End If
        End If
        Return True
    End Function

    Private Sub TransRefresh_Click(sender As Object, e As RoutedEventArgs) Handles TransRefresh.Click
        ' Re-reads the transaction list shown on the page.
        _transactions.Refresh()
    End Sub

    ''' <summary>
    ''' On any change to the principal's site list, whatever the action, both site view model lists
    ''' are rebuilt from scratch in the principal's site order. The credential view model is tied to
    ''' the selected credential only when both a person and a credential are present.
    ''' </summary>
    Private Sub PrincipalSitesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        _credentialsiteVMs.Clear()
        _personsiteVMs.Clear()

        For Each s As Site In _currentPrincipal.Sites
            Dim psvm As New PersonSiteViewModel(s)
            Dim csvm As New CredentialSiteViewModel(s)
            If _person IsNot Nothing Then
                psvm.Person = _person
                If SelectedCredential IsNot Nothing Then
                    csvm.Credential = SelectedCredential
                End If
            End If
            _personsiteVMs.Add(psvm)
            _credentialsiteVMs.Add(csvm)
        Next


    End Sub

    Public ReadOnly Property ScanTypes As ScanTypeVM
        Get
            ' Created on first access, so the change handler is attached exactly once.
            If _scanTypes Is Nothing Then
                _scanTypes = New ScanTypeVM
                AddHandler _scanTypes.PropertyChanged, AddressOf SelectedScanTypeChanged
            End If
            Return _scanTypes
        End Get
    End Property

    ''' <summary>
    ''' Any property change on the scan type model, not only the selection, closes the drop-down and
    ''' starts a scan of the selected type.
    ''' </summary>
    Private Sub SelectedScanTypeChanged(sender As Object, e As PropertyChangedEventArgs)
        ScanTypeButton.IsOpen = False
        Scan_Executed()
    End Sub

    Private Sub Scan_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        e.CanExecute = False
        If SoftwareRegistration.IsLicensedFor(LicenseType.CardScanning) Then
            e.CanExecute = True
        End If
    End Sub


    ''' <summary>
    ''' The optional parameters let this run both as a command handler and as a direct call from
    ''' SelectedScanTypeChanged. Queuing at Loaded priority lets the drop-down finish closing before
    ''' the scan starts. An unknown scan type throws on the dispatcher, not to the caller.
    ''' </summary>
    Private Sub Scan_Executed(Optional sender As Object = Nothing, Optional e As ExecutedRoutedEventArgs = Nothing)
        Dispatcher.BeginInvoke(New Action(Sub()
                                              Select Case ScanTypes.SelectedType
                                                  Case ScanType.DriversLicense
                                                      ScanDriversLicense()
                                                  Case ScanType.BusinessCard
                                                      ScanBusinessCard()
                                                  Case ScanType.ImageOnly
                                                      ScanImageOnly()
                                                  Case Else
                                                      Throw New InvalidOperationException("Invalid scan procedure selected")
                                              End Select
                                          End Sub), DispatcherPriority.Loaded)
    End Sub


    Private piCtrl As New ProgressInfoControl
    Private Sub ScanDriversLicense()
        Dim PhotosAdded As Integer = 0
        ' The license is checked again because scans started from the type selector do not pass
        ' through Scan_CanExecute.
        If Not SoftwareRegistration.IsLicensedFor(LicenseType.CardScanning) Then
            MessageBox.Show(CStr(LocalizationExtension.GetResource("NoCardScanningLicenseAvailable", "BaseDataValidation")), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
        If _person IsNot Nothing Then
            Try
                ' A COMException raised while creating or disposing the scanner object reaches the
                ' outer handler and is reported as missing scanner files. Errors during the scan
                ' itself are caught by the inner handler and shown with their own message.
                Using s As New SS800R()
                    Using New WaitCursor
                        Try
                            s.Scan()
                            ' The portrait is stored as a driver's license image and the full scan
                            ' as an Other image, both as BMP. Each one is added only if the
                            ' scanner returned it.
                            If s.ScannedPhoto IsNot Nothing Then
                                _person.Photos.Add(New ValvivioImage(_person, s.ScannedPhoto, ImageType.DriversLicense, ImageExtension.Bmp))
                                PhotosAdded += 1
                            End If
                            If s.ScannedImage IsNot Nothing Then
                                _person.Photos.Add(New ValvivioImage(_person, s.ScannedImage, ImageType.Other, ImageExtension.Bmp))
                                PhotosAdded += 1
                            End If
                            If PhotosAdded > 0 Then
                                ' The index passed is the position of the first photo just added.
                                ' For example, 3 existing photos plus 2 new ones gives 5 minus 2,
                                ' which is index 3.
                                RefreshPhotoBinding(_person.Photos.Count - PhotosAdded)
                            End If
                            ' The scanned name parts always overwrite the person's current names.
                            _person.GivenName = s.GivenName
                            _person.MiddleName = s.MiddleName
                            _person.Surname = s.Surname
                            ' Optional fields are matched only by exact name, with several
                            ' accepted spellings for some values. Fields with any other name keep
                            ' their current value.
                            For Each pofvm As PersonOptionalFieldViewModel In _personfieldVMs
                                Select Case pofvm.OptionalFieldName
                                    Case "Address"
                                        pofvm.OptionalFieldValue = s.Address
                                    Case "City"
                                        pofvm.OptionalFieldValue = s.City
                                    Case "County"
                                        pofvm.OptionalFieldValue = s.County
                                    Case "DateOfBirth", "DOB", "Date Of Birth"
                                        pofvm.OptionalFieldValue = s.DateOfBirth
                                    Case "Eyes"
                                        pofvm.OptionalFieldValue = s.Eyes
                                    Case "Hair"
                                        pofvm.OptionalFieldValue = s.Hair
                                    Case "Height"
                                        pofvm.OptionalFieldValue = s.Height
                                    Case "License", "Driver's License", "Licence", "Driver's Licence"
                                        pofvm.OptionalFieldValue = s.LicenseNumber
                                    Case "Sex", "Gender"
                                        pofvm.OptionalFieldValue = s.Sex
                                    Case "State", "Province"
                                        pofvm.OptionalFieldValue = s.State
                                    Case "Weight"
                                        pofvm.OptionalFieldValue = s.Weight
                                    Case "Zip", "Zip Code", "Postal Code"
                                        pofvm.OptionalFieldValue = s.ZipCode
                                End Select
                            Next
                        Catch ex As Exception
                            HelperFunctions.DisplayErrorMessage(ex.Message, CStr(LocalizationExtension.GetResource("ScanningError", Nothing)))
                        End Try
                    End Using
                End Using
            Catch ex As COMException
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("ScannerMissingFiles", Nothing)), CStr(LocalizationExtension.GetResource("ScanningError", Nothing)))
            End Try
        End If

    End Sub


End Class
