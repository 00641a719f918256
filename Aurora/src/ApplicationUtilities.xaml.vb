' Hosts a WPF settings page that gathers several administrative tools: scanner calibration and
' cleaning, custom-logo branding, Symelor integrated mode and extended PIN toggles,
' photo-reduction size checks, and person-type maintenance. The Loaded handler subscribes to
' settings events, copies values into controls that cannot bind, and sets the initial branding
' button states. Branding depends on two byte arrays, EliteEditionImageFile and _ivFile. The
' picker fills both, ApplyBranding or the enable button pushes them to ApplicationSettings, and
' the clear handler resets them. Person-type collection changes are queued onto the grid's
' dispatcher rather than applied directly.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.IO
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports system.Windows.Input
Imports System.Windows.Navigation
Imports System.Net.Mail
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Valvivio.HelperClasses
Imports System.Security
Imports Valvivio.ThirdParty.CSSN
Imports BaseClassLibrary.Utils

Partial Public Class ApplicationUtilities
    Inherits Page

    ''' <summary>
    ''' Shared routed commands act as fixed command identities for the page's command bindings; the
    ''' Executed and CanExecute handlers below have no Handles clause, so they run only through
    ''' those bindings.
    ''' </summary>
    Public Shared ReadOnly CalibrateScannerCommand As New RoutedCommand

    Public Shared ReadOnly CleanScannerCommand As New RoutedCommand
    Public Shared ReadOnly CreateRSAKeyCommand As New RoutedCommand
    Public Shared ReadOnly ExportPublicKeyCommand As New RoutedCommand

    Public Shared ReadOnly CreateCARootCertificateCommand As New RoutedCommand
    Public Shared ReadOnly CreateServerCertificateCommand As New RoutedCommand
    Public Shared ReadOnly ExportCARootCertificateCommand As New RoutedCommand
    Public Shared ReadOnly ExportServerCertificateCommand As New RoutedCommand

    Public Shared ReadOnly DeleteServerCertificateCommand As New RoutedCommand
    Public Shared ReadOnly ImportRootCertificateCommand As New RoutedCommand
    Public Shared ReadOnly ImportServerCertificateCommand As New RoutedCommand
    Public Shared ReadOnly ExportServerPublicCertificateCommand As New RoutedCommand

    Public Shared ReadOnly InsertEPlexFirmwareCommand As New RoutedCommand
    Public Shared ReadOnly DeleteEPlexFirmwareCommand As New RoutedCommand

    Public Shared ReadOnly AddGatewayCommand As New RoutedCommand

    ''' <summary>
    ''' A fixed list of nine firmware view models, each pairing a firmware family with one file
    ''' type; it is shared by every instance of the page.
    ''' </summary>
    Public Shared ReadOnly _ePlexMultiSegmentFirmwareVMs As New ObservableCollection(Of EPlexFirmwareViewModel) From {
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Plexor, Enums.EPlexFirmwareFileTypes.SN3000_MainNios),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Plexor, Enums.EPlexFirmwareFileTypes.Plexor),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Eplex, Enums.EPlexFirmwareFileTypes.EPlexMainNios),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Eplex, Enums.EPlexFirmwareFileTypes.EPlexSerialNios),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Eplex, Enums.EPlexFirmwareFileTypes.EPlexPhotoNios),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.SECard, Enums.EPlexFirmwareFileTypes.SECard),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.SECard, Enums.EPlexFirmwareFileTypes.NFUpdate),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Rosslare, Enums.EPlexFirmwareFileTypes.Rosslare),
        New EPlexFirmwareViewModel(Enums.EPlexFirmwareFamilyTypes.Rosslare, Enums.EPlexFirmwareFileTypes.RosslareWithBootloader)
    }

    ''' <summary>
    ''' Raw bytes of the chosen .ael logo file. Branding is applied only when this and _ivFile are
    ''' both non-null and non-empty.
    ''' </summary>
    Public Property EliteEditionImageFile As Byte() = Nothing
    Private didthistime As Boolean = False

    Private Property CreatingKey As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Besides returning the result, the getter changes control state: it disables the
    ''' enable-branding button when a logo pair is loaded or a custom logo already exists, and
    ''' clears the picker's tooltip.
    ''' </summary>
    Public ReadOnly Property IsEliteEditionButtonEnabled As Boolean
        Get
            If Thread.CurrentPrincipal.IsInRole("Administrator") Or
                                Thread.CurrentPrincipal.IsInRole("Master") AndAlso
                                SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BrandingSoftware) Then
                If (EliteEditionImageFile IsNot Nothing AndAlso _ivFile IsNot Nothing) Or ApplicationSettings.AuroraCustomLogo IsNot Nothing Then
                    EnableEliteEditionBrandingButton.IsEnabled = False

                End If

                PickEncryptedEliteEditionImage.ToolTip = Nothing
                Return True
            End If
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Returns a boxed Visibility rather than a Boolean, so it can bind directly to Visibility. The
    ''' panel shows only for Administrator or Master roles that also hold the branding license.
    ''' </summary>
    Public ReadOnly Property IsEliteEditionButtonVisible
        Get
            If (Thread.CurrentPrincipal.IsInRole("Administrator") Or
                        Thread.CurrentPrincipal.IsInRole("Master")) AndAlso
                        SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BrandingSoftware) Then
                Return Visibility.Visible
            End If
            Return Visibility.Collapsed
        End Get
    End Property
#End Region

    Private Sub ApplicationUtilities_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' These subscriptions are added on every Loaded event, and the PersonTypes handler is
        ' attached only when the collection already exists at load time.
        AddHandler ApplicationSettings.CustomLogoModified, AddressOf CustomLogoChanged
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        If ApplicationSettings.PersonTypes IsNot Nothing Then
            AddHandler DirectCast(ApplicationSettings.PersonTypes, MTObservableCollection(Of PersonType)).CollectionChanged, AddressOf PersonTypesListChanged
        End If

        Dim smtpPass As String

        ' PasswordBox.Password is not a bindable dependency property, so the stored SMTP password
        ' is copied in by hand. A DataContext of another type would make the DirectCast throw.
        If DirectCast(SMTPSetup.DataContext, SMTP) IsNot Nothing Then
            If DirectCast(SMTPSetup.DataContext, SMTP).Password IsNot Nothing Then
                smtpPass = DirectCast(SMTPSetup.DataContext, SMTP).Password
                SMTPPasswordBox.Password = smtpPass
            End If
        End If

        ' UpdateTarget makes the binding read its source again, so the enabled state reflects the
        ' values present when the page loads.
        Credentials.GetBindingExpression(IsEnabledProperty).UpdateTarget()

        ' With non-default credentials unchecked, the credential type controls start disabled.
        ' IsChecked being Nothing (indeterminate) does not match False, so they stay enabled in
        ' that case.
        If UseNonDefaultCredentialsCheckBox.IsChecked = False Then
            CredentialTypeLabel.IsEnabled = False
            CredentialTypeComboBox.IsEnabled = False
        End If

        SymelorModeChkEnabledState()

        ' An existing custom logo means branding is already active, so only Clear is offered.
        ' Without one, Pick and Enable are offered and the missing-logo hint is shown.
        If ApplicationSettings.AuroraCustomLogo IsNot Nothing Then
            PickEncryptedEliteEditionImage.IsEnabled = False
            EnableEliteEditionBrandingButton.IsEnabled = False
            ClearEliteEditionBrandingButton.IsEnabled = True
            CustomLogoMissingMessage.Visibility = Visibility.Collapsed
        Else
            PickEncryptedEliteEditionImage.IsEnabled = True
            EnableEliteEditionBrandingButton.IsEnabled = True
            ClearEliteEditionBrandingButton.IsEnabled = False
            CustomLogoMissingMessage.Visibility = Visibility.Visible
        End If

        UpdatePermissionBindings()

        ' If the text does not parse, TryParse leaves RefreshTimerValue at 0.
        Integer.TryParse(RefreshTimeTextBox.Text, RefreshTimerValue)
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseNotFoundMessage", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Forces the permission-driven bindings to be evaluated again, covering visibility, enabled
    ''' state and the logo image source.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        LoggingReasonAddButton.GetBindingExpression(VisibilityProperty).UpdateTarget()
        LoggingReasonsItemsControl.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        GatewaySettings.GetBindingExpression(VisibilityProperty).UpdateTarget()
        CustomLogo.GetBindingExpression(Image.SourceProperty).UpdateTarget()
        EliteEditionSettings.GetBindingExpression(VisibilityProperty).UpdateTarget()
        DLScannerSettings.GetBindingExpression(VisibilityProperty).UpdateTarget()
    End Sub

#Region "CustomLogo"
    ''' <summary>
    ''' Raised by ApplicationSettings when the stored logo changes; refreshing the binding makes the
    ''' Image show the new bytes.
    ''' </summary>
    Private Sub CustomLogoChanged(e As PropertyChangedEventArgs)
        CustomLogo.GetBindingExpression(Image.SourceProperty).UpdateTarget()
    End Sub
#End Region

    ''' <summary>
    ''' Limits the corporate ID to text that parses as a hexadecimal Int32 (digits 0-9 and A-F, no
    ''' 0x prefix).
    ''' </summary>
    Private Sub CorporateIDTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles CorporateIDTextBox.TextChanged
        Dim text As String = CorporateIDTextBox.Text
        If text <> String.Empty Then
            Dim isNumber As Integer
            Dim result As Boolean = Integer.TryParse(text, Globalization.NumberStyles.AllowHexSpecifier, Globalization.NumberFormatInfo.CurrentInfo, isNumber)

            If Not result Then
                ' On a failed parse only the last character is dropped and the caret moves to the
                ' end. For example, "1A3G" becomes "1A3", and the nine digits "123456789" overflow
                ' Int32 and are cut to "12345678".
                CorporateIDTextBox.Text = text.Remove(text.Length - 1, 1)
                CorporateIDTextBox.SelectionStart = CorporateIDTextBox.Text.Length
            End If
        End If
    End Sub

    ''' <summary>
    ''' The outer catch handles a COMException raised while creating or disposing the scanner object
    ''' and reports missing files. Failures in Calibrate itself are caught by the inner block, which
    ''' shows their message.
    ''' </summary>
    Private Sub CalibrateScanner_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Using scanner As New SS800R
                Using New WaitCursor
                    Try
                        scanner.Calibrate()
                        MessageBox.Show(CStr(GetResource("ScannerCalibratedSuccessfully", Nothing)), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, CStr(GetResource("ScanningError", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End Using
            End Using
        Catch ex As System.Runtime.InteropServices.COMException
            MessageBox.Show(CStr(GetResource("ScannerMissingFiles", Nothing)), CStr(GetResource("ScanningError", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Calibration is offered only when the biometric device license is present.
    ''' </summary>
    Private Sub CalibrateScanner_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BioscryptBiometricDevice) Then
            e.CanExecute = True
            Exit Sub
        End If
        e.CanExecute = False
    End Sub

    ''' <summary>
    ''' Same structure as calibration: the COMException from the scanner object maps to a
    ''' missing-files message, and other errors from Clean show their own message.
    ''' </summary>
    Private Sub CleanScanner_Executed(sender As Object, e As ExecutedRoutedEventArgs)
        Try
            Using scanner As New SS800R
                Using New WaitCursor
                    Try
                        scanner.Clean()
                        MessageBox.Show(CStr(GetResource("ScannerCleanedSuccessfully", Nothing)), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Information)
                    Catch ex As Exception
                        MessageBox.Show(ex.Message, CStr(GetResource("ScanningError", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End Using
            End Using
        Catch ex As System.Runtime.InteropServices.COMException
            MessageBox.Show(CStr(GetResource("ScannerMissingFiles", Nothing)), CStr(GetResource("ScanningError", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Cleaning uses the same license gate as calibration.
    ''' </summary>
    Private Sub CleanScanner_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
        If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BioscryptBiometricDevice) Then
            e.CanExecute = True
            Exit Sub
        End If
        e.CanExecute = False
    End Sub

#Region "Elite Edition Branding"

    ''' <summary>
    ''' Clears the stored branding, then resets the buttons and both byte arrays, so a later Enable
    ''' click requires a new pick. If the clear throws, the buttons and arrays stay as they were.
    ''' </summary>
    Private Sub ClearEliteEditionBrandingButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearEliteEditionBrandingButton.Click
        Try
            ApplicationSettings.ClearEliteEditionBranding()
            ClearEliteEditionBrandingButton.IsEnabled = False
            EnableEliteEditionBrandingButton.IsEnabled = True
            PickEncryptedEliteEditionImage.IsEnabled = True
            CustomLogoMissingMessage.Visibility = Visibility.Visible
            _ivFile = Nothing
            EliteEditionImageFile = Nothing
        Catch ex As Exception
            Dim message As String = CStr(GetResource("DeleteError", Nothing))
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, CStr(GetResource("EliteEditionImage", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Reads the chosen .ael file, then looks for a companion file with the same base name and an
    ''' .aei extension in the same folder (logo.ael pairs with logo.aei). If both are read, it
    ''' applies branding at once.
    ''' </summary>
    Private Sub PickEncryptedEliteEditionImage_Click(sender As Object, e As RoutedEventArgs) Handles PickEncryptedEliteEditionImage.Click
        Dim imageFileSelect As New System.Windows.Forms.OpenFileDialog()
        Dim pathName As String = Nothing
        Dim HeaderName As String = CStr(GetResource("EliteEditionImage", Nothing))
        imageFileSelect.Filter = "Aurora Elite Logo Files (.ael)|*.ael"
        Try
            If imageFileSelect.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                If imageFileSelect.SafeFileName IsNot Nothing Then
                    Try
                        ' pathName is set only after this read succeeds, so the .aei lookup below
                        ' runs only for a file picked in this call.
                        EliteEditionImageFile = File.ReadAllBytes(imageFileSelect.FileName)
                        pathName = Path.GetDirectoryName(imageFileSelect.FileName)
                    Catch ex As Exception
                        DisplayExceptionMessage(CStr(GetResource("ErrorImportingFile", Nothing)), HeaderName, ex)
                        Return
                    End Try
                End If
            End If
            ' If the dialog is cancelled, pathName stays Nothing and no .aei read happens. Any
            ' arrays kept from an earlier pick can still reach the apply step below.
            If EliteEditionImageFile IsNot Nothing Then
                If pathName IsNot Nothing Then
                    Try
                        _ivFile = File.ReadAllBytes(pathName + "\" + Path.GetFileNameWithoutExtension(imageFileSelect.FileName) + ".aei")
                    Catch ex As Exception
                        ' A missing or unreadable .aei file is reported here but does not end the
                        ' method. The apply step then finds _ivFile as it was before this pick.
                        DisplayExceptionMessage(CStr(GetResource("PleaseSelectImportFile", Nothing)), HeaderName, ex)
                    End Try
                End If
            End If
            If EliteEditionImageFile IsNot Nothing AndAlso _ivFile IsNot Nothing Then
                Try
                    ApplyBranding()
                Catch ex As Exception
                    DisplayExceptionMessage(CStr(GetResource("ErrorImportingFile", Nothing)), HeaderName, ex)
                End Try
            End If

        Catch ex As Exception
            ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            DisplayExceptionMessage(CStr(GetResource("AddError", Nothing)), HeaderName, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Pushes the logo and companion bytes to ApplicationSettings and switches the buttons to the
    ''' applied state. If either array is null, it shows ImageAndIVRequired. If both exist but one
    ''' is empty, it does nothing and shows no message.
    ''' </summary>
    Private Sub ApplyBranding()
        If EliteEditionImageFile IsNot Nothing AndAlso _ivFile IsNot Nothing Then
            If EliteEditionImageFile.Length > 0 AndAlso _ivFile.Length > 0 Then
                Try
                    ApplicationSettings.EnableEliteEditionBranding(
                        EliteEditionImageFile, _ivFile)
                    PickEncryptedEliteEditionImage.IsEnabled = False
                    EnableEliteEditionBrandingButton.IsEnabled = False
                    ClearEliteEditionBrandingButton.IsEnabled = True
                    CustomLogoMissingMessage.Visibility = Visibility.Collapsed
                Catch ex As Exception
                    DisplayExceptionMessage(
                        CStr(GetResource("ErrorImportingFile", Nothing)),
                        CStr(GetResource("EliteEditionImage", Nothing)), ex)
                End Try
            End If
        Else
            DisplayErrorMessage(CStr(GetResource("ImageAndIVRequired", Nothing)), CStr(GetResource("EliteEditionImage", Nothing)))
        End If
    End Sub

    ''' <summary>
    ''' Uses the same checks and state changes as ApplyBranding, in response to an explicit button
    ''' click after the files are picked.
    ''' </summary>
    Private Sub EnableEliteEditionBrandingButton_Click(sender As Object, e As RoutedEventArgs) Handles EnableEliteEditionBrandingButton.Click
        If EliteEditionImageFile IsNot Nothing AndAlso _ivFile IsNot Nothing Then
            If EliteEditionImageFile.Length > 0 AndAlso _ivFile.Length > 0 Then
                Try
                    ApplicationSettings.EnableEliteEditionBranding(
                        EliteEditionImageFile, _ivFile)
                    PickEncryptedEliteEditionImage.IsEnabled = False
                    EnableEliteEditionBrandingButton.IsEnabled = False
                    ClearEliteEditionBrandingButton.IsEnabled = True
                    CustomLogoMissingMessage.Visibility = Visibility.Collapsed
                Catch ex As Exception
                    DisplayExceptionMessage(CStr(GetResource("ErrorImportingFile", Nothing)), CStr(GetResource("EliteEditionImage", Nothing)), ex)
                End Try
            End If
        Else
            DisplayErrorMessage(CStr(GetResource("ImageAndIVRequired", Nothing)),
                            CStr(GetResource("EliteEditionImage", Nothing)))
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Enabling integrated mode asks for confirmation, and the default answer is No. Answering No
    ''' unchecks the box.
    ''' </summary>
    Private Sub SymelorIntegratedMode_Clicked(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = TryCast(sender, CheckBox)
        If chk IsNot Nothing AndAlso chk.IsChecked.GetValueOrDefault Then
            If MessageBox.Show($"{GetResource("OnceSymelorIntegratedMode", Nothing)}{Environment.NewLine}{Environment.NewLine}{GetResource("AreYouSureSymelorIntegratedMode", Nothing)} ", CStr(GetResource("SymelorIntegratedMode", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Asterisk, MessageBoxResult.No) = MessageBoxResult.No Then
                chk.IsChecked = False
                Return
            End If
            ' When the branding license is present and some credential has more than 30 groups, a
            ' second confirmation follows. Answering No there also unchecks the box.
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.BrandingSoftware) Then
                If ApplicationSettings.AppSettings.CheckIfAnyCredentialsHaveMoreThen30Groups Then
                    If MessageBox.Show($"{GetResource("SymelorMaxGroups", Nothing)}{Environment.NewLine}{Environment.NewLine}{GetResource("AreYouSureSymelorIntegratedMode", Nothing)}",
                                       CStr(GetResource("SymelorIntegratedMode", Nothing)), MessageBoxButton.YesNo) = MessageBoxResult.No Then
                        chk.IsChecked = False
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once integrated mode is saved as on, the checkbox is disabled so it cannot be turned off
    ''' from this page. While the mode is off, the checkbox stays enabled. Null AppSettings leaves
    ''' the checkbox unchanged.
    ''' </summary>
    Private Sub SymelorModeChkEnabledState()
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso
        ApplicationSettings.AppSettings.SymelorIntegratedMode AndAlso SymelorModeChk.IsEnabled Then
            SymelorModeChk.IsEnabled = False
        ElseIf ApplicationSettings.AppSettings IsNot Nothing AndAlso
        Not ApplicationSettings.AppSettings.SymelorIntegratedMode Then
            SymelorModeChk.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Only unchecking asks for confirmation. A Nothing sender makes chk?.IsChecked Nothing, which
    ''' fails the comparison, so no prompt appears.
    ''' </summary>
    Private Sub ExtendedPin_Click(sender As Object, e As RoutedEventArgs)
        Dim chk As CheckBox = TryCast(sender, CheckBox)
        If chk?.IsChecked = False Then
            If MessageBox.Show($"{GetResource("DisablingExtendedPIN", Nothing)}{Environment.NewLine}{Environment.NewLine}{GetResource("AreYouSureDisableExtendedPIN", Nothing)} ", CStr(GetResource("ExtendedPin", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Asterisk, MessageBoxResult.No) = MessageBoxResult.No Then
                ' Answering No puts the checkbox back to checked, which keeps the extended PIN
                ' setting enabled.
                chk.IsChecked = True
                Return
            End If
        End If
    End Sub

#Region "Photo Reduction Size Validation"
    Private Sub ReducePhotosOverSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReducePhotosOverSize.SelectionChanged
        ValidatePhotoReduction()
    End Sub

    Private Sub ReducePhotosToSize_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReducePhotosToSize.SelectionChanged
        ValidatePhotoReduction()
    End Sub

    ''' <summary>
    ''' The null checks cover SelectionChanged firing during InitializeComponent, before both combo
    ''' boxes exist.
    ''' </summary>
    Private Sub ValidatePhotoReduction()
        If ReducePhotosOverSize Is Nothing OrElse ReducePhotosToSize Is Nothing Then Return
        ' The comparisons are late-bound on SelectedValue. NotUsed on either side skips the check.
        If ReducePhotosToSize.SelectedValue = Enums.ReducePhotos.NotUsed OrElse ReducePhotosOverSize.SelectedValue = Enums.ReducePhotos.NotUsed Then Return
        ' Only a warning is shown; the selection is not reverted. For example, an over-size
        ' threshold below the target size shows PhotoSizesError.
        If ReducePhotosOverSize.SelectedValue < ReducePhotosToSize.SelectedValue Then
            MessageBox.Show(Utils.GetResource("PhotoSizesError"), Utils.GetResource("AppSettings"), MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub
#End Region

#Region "PersonType"

    Private Sub PersonTypeAddButton_Click(sender As Object, e As RoutedEventArgs) Handles PersonTypeAddButton.Click
        Try
            ' A new person type is added through the collection's Create method, and this page
            ' updates through PersonTypesListChanged.
            ApplicationSettings.PersonTypes.Create()
        Catch ex As Exception
            Dim message As String = CStr(GetResource("AddError", Nothing))
            ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, Utils.GetResource("PersonType"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub PersonTypeDeleteButton_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' The sender is late-bound: the button's DataContext is the row's PersonType. Anything
            ' else ends the handler without action.
            Dim selectedPersonType As PersonType = TryCast(sender.DataContext, PersonType)
            If selectedPersonType Is Nothing Then Exit Sub
            ' Removal happens only after ConfirmDelete returns True.
            If ConfirmDelete(Utils.GetResource("PersonType"), selectedPersonType.Name, Nothing, True) Then
                ApplicationSettings.PersonTypes.Remove(selectedPersonType)
            End If
        Catch ex As ArgumentOutOfRangeException
            ' An ArgumentOutOfRangeException shows only its ParamName as the message text, and an
            ' InvalidOperationException shows its Message. Neither is logged; any other exception
            ' is logged and shown as a generic delete error.
            MessageBox.Show(ex.ParamName, Utils.GetResource("PersonType"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As InvalidOperationException
            MessageBox.Show(ex.Message, Utils.GetResource("PersonType"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = CStr(GetResource("DeleteError", Nothing))
            ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, Utils.GetResource("PersonType"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region

#Region "PersonType List Changed"

    ''' <summary>
    ''' Handles only Add and Remove actions. Replace, Move and Reset notifications cause no updates.
    ''' </summary>
    Private Sub PersonTypesListChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' The view model is looked up by its resource key "applicationSettings"; FindResource
        ' throws if that key is not found.
        Dim vm = DirectCast(Me.FindResource("applicationSettings"), ApplicationSettingsViewModel)
        If e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Add Then
            For Each addedItem In e.NewItems
                ' Each added item is queued onto the grid's dispatcher with BeginInvoke. The
                ' update therefore runs on the UI thread even when the collection changes on
                ' another thread, and it runs after this handler returns.
                PersonTypeGridView.Dispatcher.BeginInvoke(New PersonTypeAddItemDelegate(AddressOf PersonTypeAddItem), addedItem, vm.PersonTypes)
            Next
        ElseIf e.Action = System.Collections.Specialized.NotifyCollectionChangedAction.Remove Then
            For Each removedItem In e.OldItems
                ' Removals are queued the same way, one dispatcher call per removed item, together
                ' with the view model's PersonTypes collection.
                PersonTypeGridView.Dispatcher.BeginInvoke(New PersonTypeRemoveItemDelegate(AddressOf PersonTypeRemoveItem), removedItem, vm.PersonTypes)
            Next
        End If
    End Sub

#End Region

End Class
