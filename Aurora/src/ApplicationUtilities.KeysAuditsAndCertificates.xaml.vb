' Code-behind for a settings page that reloads the shared ApplicationSettings objects, guards
' navigation away while edits are pending, and hosts commands for RSA key creation and export,
' offline audit import, and certificate creation, export, deletion and store import. Refresh
' reloads each listed settings object that is non-null and restores the communication server
' selection by ID. The Navigating handler calls ConfirmExit, which decides whether pending edits
' are saved, discarded or keep the user on the page. Audit import runs on a lazily created
' BackgroundWorker that passes errors back through its result. Several certificate commands read
' their target certificate from the DataContext of the element that raised the command, then call
' RefreshCertificateState.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Markup

Partial Public Class ApplicationUtilities
  Inherits Page
  Implements IComponentConnector, INotifyPropertyChanged

  ''' <summary>
  ''' Reloads every settings object that exists, discarding nothing explicitly: each Refresh(True)
  ''' call is guarded, so a settings object that was never loaded is simply skipped.
  ''' </summary>
  Public Sub Refresh()
    If (ApplicationSettings.PersonTypes IsNot Nothing) Then ApplicationSettings.PersonTypes.Refresh(True)
    If (ApplicationSettings.LoggingReasons IsNot Nothing) Then ApplicationSettings.LoggingReasons.Refresh(True)
    If (ApplicationSettings.SMTP IsNot Nothing) Then
      ' Re-reads the SMTP panel's DataContext binding before the SMTP object refreshes, so the
      ' panel is bound to the current settings instance.
      SMTPSetup.GetBindingExpression(FrameworkElement.DataContextProperty).UpdateTarget()
      ApplicationSettings.SMTP.Refresh(True)
    End If
    If (ApplicationSettings.AppSettings IsNot Nothing) Then
      ApplicationSettings.AppSettings.Refresh(True)
      SymelorModeChkEnabledState()
    End If
    If (ApplicationSettings.ADAgentSettings IsNot Nothing) Then ApplicationSettings.ADAgentSettings.Refresh(True)
    ' The selected server's ID is captured before CommunicationServers reloads, so the same server
    ' can be selected again afterwards. Guid.Empty means nothing was selected and no restore is
    ' tried.
    Dim selectedServerId = Guid.Empty
    If (SelectedServer.SelectedIndex >= 0) Then selectedServerId = DirectCast(SelectedServer.SelectedItem, CommunicationServer).ID
    If ApplicationSettings.CommunicationServers IsNot Nothing Then ApplicationSettings.CommunicationServers.Refresh(True)
    If selectedServerId <> Guid.Empty Then
      If (ApplicationSettings.CommunicationServers IsNot Nothing) Then
        Dim currentServerCollection As List(Of CommunicationServer) = ApplicationSettings.CommunicationServers.ToList()
        ' The index found in the reloaded list is applied straight to SelectedServer, so the
        ' control's items must keep the collection's order. For example, if the saved server now
        ' sits third in the list, SelectedIndex becomes 2. If the server is gone, FindIndex
        ' returns -1 and the selection is left alone.
        Dim id As Integer = currentServerCollection.FindIndex(Function(x) x.ID = selectedServerId)
        If id <> -1 Then SelectedServer.SelectedIndex = id
      End If
    End If
    If (ApplicationSettings.Gateways IsNot Nothing) Then ApplicationSettings.Gateways.Refresh(True)
    If (ApplicationSettings.OutputModuleColumns IsNot Nothing) Then ApplicationSettings.OutputModuleColumns.Refresh(True)
    RefreshCertificateState()
  End Sub

  ''' <summary>
  ''' Returns True when the page may be left. It prompts only when all eight settings objects exist
  ''' and at least one reports WasModified. If any of them is Nothing, no prompt appears and the
  ''' result is True.
  ''' </summary>
  Public Function ConfirmExit() As Boolean
    Dim okToExit As Boolean = True
    ' The plain And/Or operators evaluate every operand. The AndAlso between the two groups
    ' ensures WasModified is read only after all eight null checks have passed.
    If (ApplicationSettings.PersonTypes IsNot Nothing And ApplicationSettings.LoggingReasons IsNot Nothing And ApplicationSettings.SMTP IsNot Nothing And ApplicationSettings.AppSettings IsNot Nothing And ApplicationSettings.ADAgentSettings IsNot Nothing And ApplicationSettings.CommunicationServers IsNot Nothing And ApplicationSettings.Gateways IsNot Nothing And ApplicationSettings.OutputModuleColumns IsNot Nothing) AndAlso (ApplicationSettings.PersonTypes.WasModified Or ApplicationSettings.LoggingReasons.WasModified Or ApplicationSettings.ADAgentSettings.WasModified Or ApplicationSettings.SMTP.WasModified Or ApplicationSettings.AppSettings.WasModified Or ApplicationSettings.CommunicationServers.WasModified Or ApplicationSettings.Gateways.WasModified Or ApplicationSettings.OutputModuleColumns.WasModified) Then
      Select Case MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
        Case MessageBoxResult.Yes
          Using wc As New WaitCursor()
            ' Yes: the exit is allowed only if Save reports success, so a failed save keeps the
            ' user on the page.
            okToExit = Save()
          End Using
        Case MessageBoxResult.No
          Using wc As New WaitCursor()
            ' No: only the objects that report changes roll them back. okToExit stays True, so
            ' navigation proceeds with the stored values.
            If ApplicationSettings.PersonTypes.WasModified Then ApplicationSettings.PersonTypes.RejectChanges()
            If ApplicationSettings.LoggingReasons.WasModified Then ApplicationSettings.LoggingReasons.RejectChanges()
            If ApplicationSettings.SMTP.WasModified Then ApplicationSettings.SMTP.RejectChanges()
            If ApplicationSettings.AppSettings.WasModified Then ApplicationSettings.AppSettings.RejectChanges()
            If ApplicationSettings.CommunicationServers.WasModified Then ApplicationSettings.CommunicationServers.RejectChanges()
            If ApplicationSettings.ADAgentSettings.WasModified Then ApplicationSettings.ADAgentSettings.RejectChanges()
            If ApplicationSettings.Gateways.WasModified Then ApplicationSettings.Gateways.RejectChanges()
            If ApplicationSettings.OutputModuleColumns.WasModified Then ApplicationSettings.OutputModuleColumns.RejectChanges()
          End Using
        Case Else
          ' Cancel, or closing the box, keeps the user on the page without saving or discarding
          ' anything.
          okToExit = False
      End Select
    End If
    Return okToExit
  End Function

  Private Sub NavigationService_Navigating(ByVal sender As Object, ByVal e As System.Windows.Navigation.NavigatingCancelEventArgs)
    ' AndAlso means ConfirmExit is not even asked when the database cannot be reached, and
    ' navigation is then always cancelled.
    If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
      ' Both handlers are detached once leaving is approved, so they do not fire again for this
      ' page instance after it is gone.
      RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
      RemoveHandler ApplicationSettings.CustomLogoModified, AddressOf CustomLogoChanged
    Else
      e.Cancel = True
    End If
  End Sub

  ''' <summary>
  ''' True while complex passwords are off, or after the user confirmed turning them on during this
  ''' visit (didthistime). It is False only when the setting was already on without that
  ''' confirmation.
  ''' </summary>
  Public Property ComplexPasswordsEnabledNotSaved As Boolean
    Get
      Return Not ApplicationSettings.AppSettings.ComplexPasswordsEnabled OrElse didthistime
    End Get
    Private Set(ByVal value As Boolean)
      didthistime = value
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ComplexPasswordsEnabledNotSaved"))
    End Set
  End Property

  ''' <summary>
  ''' Runs after the check box binding has written its value to AppSettings. Turning the option on
  ''' must be confirmed: No writes False back, and Yes marks didthistime.
  ''' </summary>
  Private Sub ComplexPasswordsCheckBox_SourceUpdated(sender As Object, e As DataTransferEventArgs)
    If ApplicationSettings.AppSettings.ComplexPasswordsEnabled Then
      Dim reslt As MessageBoxResult = MessageBox.Show(Utils.GetResource("EnforceComplexPasswordsQuestion"), CStr(ResourceTools.LocalizationExtension.GetResource("EnableComplexPasswords", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)
      If reslt = MessageBoxResult.No Then
        ApplicationSettings.AppSettings.ComplexPasswordsEnabled = False
      Else
        ' This assigns the backing field rather than the property, so no PropertyChanged
        ' notification is raised at this point.
        didthistime = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' CreatingKey is set before the asynchronous generation starts, so CreateRSAKey_CanExecute
  ''' disables the command while the key is being built.
  ''' </summary>
  Private Sub CreateRSAKey_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Dim res As MessageBoxResult = MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("RSAKeyWarning", Nothing)), FileAttributes.AssemblyProduct, MessageBoxButton.OKCancel, MessageBoxImage.Exclamation, MessageBoxResult.Cancel)
    If res = MessageBoxResult.OK Then
      CreatingKey = True
      ApplicationSettings.AppSettings.CreateRSAKeyAsync().ContinueWith(Sub(t)
                                                                         ' A faulted task resets CreatingKey and shows the
                                                                         ' innermost exception message. Any other outcome,
                                                                         ' including a cancelled task, goes to
                                                                         ' CreateRSAKeyCompleted.
                                                                         If t.IsFaulted Then
                                                                           CreatingKey = False
                                                                           MessageBox.Show(t.Exception.GetBaseException().Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
                                                                         Else
                                                                           CreateRSAKeyCompleted()
                                                                         End If
                                                                       End Sub)
    End If
  End Sub

  Private Sub CreateRSAKeyCompleted()
    CreatingKey = False
    MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("RSAKeyCompleted", Nothing)), FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Information)
  End Sub

  Private Sub CreateRSAKey_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    ' The command is unavailable once a key exists or while one is being created. Or is not
    ' short-circuiting, so RSAKeyExists is called every time.
    e.CanExecute = Not (ApplicationSettings.AppSettings.RSAKeyExists() Or CreatingKey)
  End Sub

  Private Sub ExportPublicKey_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    ' The suggested file name is the value of the first registered license, and the dialog
    ' defaults to the .kbmk extension.
    Dim sfd As New Microsoft.Win32.SaveFileDialog With {.FileName = SoftwareRegistration.Licenses(0).LicenseValue, .DefaultExt = ".kbmk", .Filter = "Valvivio BLE Mobile Key (.kbmk)|*.kbmk"}
    Dim res As Boolean = sfd.ShowDialog().Value
    If res Then
      ApplicationSettings.AppSettings.ExportPublicKey(sfd.FileName)
    End If
  End Sub

  Private Sub ExportPublicKey_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = ApplicationSettings.AppSettings.RSAKeyExists()
  End Sub

  Private Sub EnforcePeopleSiteEnrollmentCheckBox_Checked(sender As Object, e As RoutedEventArgs)
    ' The question is asked only when the box is checked and AppSettings reports the enforcement
    ' setting as changed. Answering No switches enforcement back off.
    If EnforcePeopleSiteEnrollmentCheckBox.IsChecked AndAlso ApplicationSettings.AppSettings.EnforcePersonSiteEnrollmentChanged Then
      Dim reslt As MessageBoxResult = MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("AppSettingsDeletePeopleInNoSitesQuestion", Nothing)), Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No)
      If reslt = MessageBoxResult.No Then
        ApplicationSettings.AppSettings.EnforcePeopleSiteEnrollment = False
      End If
    End If
  End Sub

#Region "Import Audit Logs"
  ''' <summary>
  ''' The worker is created and its two handlers are attached only on first access. Later imports
  ''' reuse the same worker, so handlers are never attached twice. RunWorkerAsync throws if a
  ''' previous import is still running.
  ''' </summary>
  Private ReadOnly Property ImportAudits_BackgroundWorker As BackgroundWorker
    Get
      If _backgroundWorker Is Nothing Then
        _backgroundWorker = New BackgroundWorker()
        AddHandler _backgroundWorker.DoWork, AddressOf Worker_DoWork
        AddHandler _backgroundWorker.RunWorkerCompleted, AddressOf Worker_RunWorkerCompleted
      End If
      Return _backgroundWorker
    End Get
  End Property

  Private Sub Worker_DoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)
    Try
      ' A missing or non-string argument does nothing and completes with no result, which the
      ' completion handler treats as success.
      Dim fileName As String = TryCast(e.Argument, String)
      If fileName IsNot Nothing Then
        EPlexIntegration.ImportingAudits(fileName)
      End If
    Catch ex As Exception
      ' The exception is stored as the result instead of being rethrown. Worker_RunWorkerCompleted
      ' therefore reads failures from e.Result, and a Nothing result means the import succeeded.
      e.Result = ex
    End Try
  End Sub

  Private Sub Worker_RunWorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
    ' The busy indicator lives on the ApplicationState that is the DataContext of the window
    ' hosting this page. It is cleared before any result is examined, so it is reset on success
    ' and on failure.
    Dim appState As ApplicationState = DirectCast(Me.FindAncestorOfType(GetType(Windows.Window)), Windows.Window).DataContext
    appState.IsBusy = False
    appState.BusyMessage = String.Empty
    Mouse.OverrideCursor = Nothing
    If e.Result Is Nothing Then
      Return
    End If
    Dim resultType As Type = e.Result.GetType()
    ' This is an exact type match, so subclasses of ValvivioImportingAuditException fall to the
    ' generic branch. Only this exact type shows its own Message; everything else shows the
    ' localized generic text.
    If resultType Is GetType(ValvivioImportingAuditException) Then
      ' Only this branch shows the exception's own message to the user. The full text and stack
      ' trace are logged in both branches.
      Dim valviVioImportingAuditException = TryCast(e.Result, Exception)
      If valviVioImportingAuditException IsNot Nothing Then
        ErrorManagement.LogError($"Offline Audits Import Error{Environment.NewLine}{valviVioImportingAuditException.ToString()}{Environment.NewLine}{valviVioImportingAuditException.StackTrace}")
        MessageBox.Show(valviVioImportingAuditException.Message, CStr(ResourceTools.LocalizationExtension.GetResource("OfflineAuditsImport", Nothing)), MessageBoxButton.OK, MessageBoxImage.[Error])
      End If
    Else
      ' Any other stored result gets the localized generic text. It is logged only if it really is
      ' an Exception.
      Dim genericErrorException = TryCast(e.Result, Exception)
      Dim genericErrorMessage As String = CStr(ResourceTools.LocalizationExtension.GetResource("OfflineAuditsImportError", Nothing))
      If genericErrorException IsNot Nothing Then ErrorManagement.LogError($"Offline Audits Import Error{Environment.NewLine}{genericErrorException.ToString()}{Environment.NewLine}{genericErrorException.StackTrace}")
      MessageBox.Show(genericErrorMessage, CStr(ResourceTools.LocalizationExtension.GetResource("OfflineAuditsImport", Nothing)), MessageBoxButton.OK, MessageBoxImage.[Error])
    End If
  End Sub

  Private Sub OfflineAudits_Click(sender As Object, e As RoutedEventArgs)
    ' Only .dat files are offered. GetValueOrDefault treats a Nothing dialog result the same as
    ' Cancel.
    Dim openFileDlg As New Microsoft.Win32.OpenFileDialog() With {.Filter = "dat files (*.dat)|*.dat"}
    Try
      Dim result As Boolean? = openFileDlg.ShowDialog()
      If result.GetValueOrDefault() Then
        ' The busy message and wait cursor are set before the worker starts.
        ' Worker_RunWorkerCompleted is what clears them.
        Dim appState As ApplicationState = DirectCast(Me.FindAncestorOfType(GetType(Windows.Window)), Windows.Window).DataContext
        appState.IsBusy = True
        appState.BusyMessage = CStr(ResourceTools.LocalizationExtension.GetResource("ImportingAudits", Nothing))
        Mouse.OverrideCursor = Cursors.Wait
        ImportAudits_BackgroundWorker.RunWorkerAsync(openFileDlg.FileName)
      End If
    Catch ex As Exception
      Dim genericErrorMessage As String = CStr(ResourceTools.LocalizationExtension.GetResource("OfflineAuditsImportError", Nothing))
      ErrorManagement.LogError($"Offline Audits Import Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
      MessageBox.Show(genericErrorMessage, CStr(ResourceTools.LocalizationExtension.GetResource("OfflineAuditsImport", Nothing)), MessageBoxButton.OK, MessageBoxImage.[Error])
    End Try
  End Sub
#End Region

#Region "Certificates"

  Private Sub CreateCARootCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    ' Creating a root certificate requires an elevated administrator process. Otherwise a
    ' localized error is shown and nothing is created.
    Dim user As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
    If Not user.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator) Then
      HelperFunctions.DisplayErrorMessage(Utils.GetResource("RunAuroraAsAdministratorCreateCertificate"), CStr(ResourceTools.LocalizationExtension.GetResource("CreateCARootCertificate", Nothing)))
      Return
    End If

    ApplicationSettings.AppSettings.CreateCARoot()
    ' Refreshes the root view model and certificate list so the new root appears and this
    ' command's CanExecute turns off.
    RefreshCertificateState()
  End Sub

  Private Sub CreateCARootCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    ' Only one root can be created: the command is enabled only while no root certificate exists.
    e.CanExecute = ApplicationSettings.AppSettings.RootCertificate Is Nothing
  End Sub

  Private Sub CreateServerCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Dim user As New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent())
    If Not user.IsInRole(Security.Principal.WindowsBuiltInRole.Administrator) Then
      HelperFunctions.DisplayErrorMessage(Utils.GetResource("RunAuroraAsAdministratorCreateCertificate"), CStr(ResourceTools.LocalizationExtension.GetResource("CreateNewCertificate", Nothing)))
      Return
    End If

    ' A positive return from CreateEndEntityCertificate clears the name box. Otherwise the typed
    ' name stays in place.
    If ApplicationSettings.AppSettings.CreateEndEntityCertificate(NewCertificateCN.Text) > 0 Then
      NewCertificateCN.Clear()
    End If
  End Sub

  Private Sub CreateServerCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    ' Requires a non-blank name; the administrator check happens only when the command runs.
    e.CanExecute = Not String.IsNullOrWhiteSpace(NewCertificateCN.Text)
  End Sub

  Private Sub ExportCARootCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    ' The dialog style is read from a resource dictionary loaded from the application pack URI.
    ' The view model receives the dialog as ParentVisual before the dialog opens.
    Dim dlg As New ValvivioDialogWindow() With {.Style = DirectCast((New ResourceDictionary() With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("ExportPublicCertificateStyle"), Style), .Title = FileAttributes.AssemblyProduct}
    Dim exportPublicCertificateViewModel As New ExportPublicCertificateViewModel() With {.ParentVisual = dlg}
    dlg.DataContext = exportPublicCertificateViewModel
    dlg.ShowDialog()

    ' A DialogResult of Nothing or False counts as cancel. Only a confirmed dialog triggers the
    ' export, and export errors are shown as their raw message.
    If dlg.DialogResult.GetValueOrDefault() Then
      Try
        ApplicationSettings.AppSettings.ExportRootCertificate(exportPublicCertificateViewModel.FilePath)
      Catch ex As Exception
        MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
    End If
  End Sub

  Private Sub ExportCARootCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = ApplicationSettings.AppSettings.RootCertificate IsNot Nothing
  End Sub

  Private Sub ExportServerCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    ' Same dialog pattern as the root export, but styled for a private export so the view model
    ' also collects a password.
    Dim dlg As New ValvivioDialogWindow() With {.Style = DirectCast((New ResourceDictionary() With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("ExportPrivateCertificateStyle"), Style), .Title = FileAttributes.AssemblyProduct}
    Dim exportPrivateCertificateViewModel As New ExportPrivateCertificateViewModel() With {.ParentVisual = dlg}
    dlg.DataContext = exportPrivateCertificateViewModel
    dlg.ShowDialog()

    If dlg.DialogResult.GetValueOrDefault() Then
      Try
        ' The certificate comes from the DataContext of the element that raised the command, for
        ' example a row template in CertificatesList. The cast fails, and the message box shows
        ' the error, if that DataContext is not an X509Certificate2.
        Dim vm = DirectCast(e.OriginalSource, FrameworkElement)
        Dim endEntityCert As Security.Cryptography.X509Certificates.X509Certificate2 = vm.DataContext
        ' Writes the certificate as a PKCS#12 file protected by the password entered in the
        ' dialog.
        ApplicationSettings.AppSettings.ExportPKCS12(exportPrivateCertificateViewModel.FilePath, endEntityCert, exportPrivateCertificateViewModel.Password)
      Catch ex As Exception
        MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
    End If
  End Sub

  Private Sub ExportServerCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub ExportServerPublicCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Dim dlg As New ValvivioDialogWindow() With {.Style = DirectCast((New ResourceDictionary() With {.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")})("ExportPublicCertificateStyle"), Style), .Title = FileAttributes.AssemblyProduct}
    Dim exportPublicCertificateViewModel As New ExportPublicCertificateViewModel() With {.ParentVisual = dlg}
    dlg.DataContext = exportPublicCertificateViewModel
    dlg.ShowDialog()

    If dlg.DialogResult.GetValueOrDefault() Then
      Try
        Dim vm = DirectCast(e.OriginalSource, FrameworkElement)
        Dim endEntityCert As Security.Cryptography.X509Certificates.X509Certificate2 = vm.DataContext
        ' Writes only the public X.509 certificate, so no password is collected.
        ApplicationSettings.AppSettings.ExportX509(exportPublicCertificateViewModel.FilePath, endEntityCert)
      Catch ex As Exception
        MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
    End If
  End Sub

  Private Sub ExportServerPublicCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub DeleteServerCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      ' Deletion happens at once, with no confirmation, on the certificate bound to the element
      ' that raised the command.
      Dim vm = DirectCast(e.OriginalSource, FrameworkElement)
      Dim endentitycert As Security.Cryptography.X509Certificates.X509Certificate2 = vm.DataContext
      ApplicationSettings.AppSettings.DeleteEndEntityCertificate(endentitycert)
    Catch ex As Exception
      MessageBox.Show(ex.Message, FileAttributes.AssemblyProduct, MessageBoxButton.OK, MessageBoxImage.Error)
    End Try
  End Sub

  Private Sub DeleteServerCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    e.CanExecute = True
  End Sub

  Private Sub ImportRootCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      Dim vm = DirectCast(e.OriginalSource, FrameworkElement)
      ' The root certificate is taken from the raising element's DataContext, and the view is
      ' refreshed only after the store import succeeds.
      Dim rootCert As Security.Cryptography.X509Certificates.X509Certificate2 = vm.DataContext
      ApplicationSettings.AppSettings.ImportRootCertificateIntoStore(rootCert)
      RefreshCertificateState()
    Catch ex As Exception
      ' Any failure, including a wrong DataContext, shows the same localized message without the
      ' exception detail.
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("ImportError", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("FailedToImportCertificate", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
    End Try
  End Sub

  Private Sub ImportServerCertificate_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
    Try
      Dim vm = DirectCast(e.OriginalSource, FrameworkElement)
      Dim endEntityCert As Security.Cryptography.X509Certificates.X509Certificate2 = vm.DataContext
      ' Mirrors the root import, but places an end-entity certificate into the store.
      ApplicationSettings.AppSettings.ImportServerCertificateIntoStore(endEntityCert)
      RefreshCertificateState()
    Catch ex As Exception
      MessageBox.Show(CStr(ResourceTools.LocalizationExtension.GetResource("ImportError", Nothing)), CStr(ResourceTools.LocalizationExtension.GetResource("FailedToImportCertificate", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error, MessageBoxResult.OK)
    End Try
  End Sub

  Private Sub ImportCertificate_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
    ' Both store imports are offered only when the current Windows identity is in the
    ' Administrators role.
    e.CanExecute = New Security.Principal.WindowsPrincipal(Security.Principal.WindowsIdentity.GetCurrent()).IsInRole(Security.Principal.WindowsBuiltInRole.Administrator)
  End Sub

  ''' <summary>
  ''' The root certificate view model is a page resource that re-reads its state on Refresh.
  ''' </summary>
  Private Sub RefreshCertificateState()
    Dim rVM As RootCertificateViewModel = CType(Me.FindResource("RootCertificateVM"), RootCertificateViewModel)
    If rVM IsNot Nothing Then
      rVM.Refresh()
    End If
    If CertificatesList IsNot Nothing Then
      ' Forces the list to re-read its ItemsSource binding, so certificates added or removed in
      ' AppSettings appear without rebinding the page.
      CertificatesList.GetBindingExpression(ItemsControl.ItemsSourceProperty).UpdateTarget()
    End If
  End Sub

#End Region

#Region "Scanner Calibration and Clean"
#End Region

End Class
