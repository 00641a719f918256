' Event handlers for a settings page that manages communication servers, logging reasons, SMTP
' mail settings, an Active Directory sync button and gateways. Both add paths check the bound grid
' with ValidationHelper and then the collection's own Validate. Only when both pass do they create
' an item and select it; otherwise they gather all messages into one error box. The server list
' refuses to move away from a server whose grid or model is invalid, which keeps
' CommsServerGrid.DataContext and the list selection in step. Unexpected exceptions are logged
' through ErrorManagement, and the user sees only a localized message.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports Valvivio.Engines
Imports Valvivio.ResourceTools
Imports Valvivio.ResourceTools.LocalizationExtension

Partial Public Class ApplicationUtilities : Inherits Page

   ''' <summary>
   ''' Adds only when absent, so repeated calls with the same value leave a single entry, judged by
   ''' the collection's Contains equality.
   ''' </summary>
   Private Sub PersonTypeAddItem(ptype As PersonType, list As ObservableCollection(Of PersonType))
      If Not list.Contains(ptype) Then
         list.Add(ptype)
      End If
   End Sub

   ''' <summary>
   ''' Removing a value that is not in the list does nothing, so callers need not check first.
   ''' </summary>
   Private Sub PersonTypeRemoveItem(ptype As PersonType, list As ObservableCollection(Of PersonType))
      If list.Contains(ptype) Then
         list.Remove(ptype)
      End If
   End Sub

#Region "Events"

#Region "Communication Servers"

   ''' <summary>
   ''' Adds a communication server
   ''' </summary>
   Private Sub CommsServerAddButton_Click(sender As Object, e As RoutedEventArgs) Handles CommsServerAddButton.Click
      ' errors collects binding messages from the grid, and valvivioErrors collects model messages
      ' from the collection's Validate; both feed the single message box below.
      Dim errors As New List(Of String)
      Dim valvivioErrors As New List(Of ValvivioValidationError)
      ' When CommunicationServers is Nothing the click does nothing and shows no message.
      If (ApplicationSettings.CommunicationServers IsNot Nothing) Then
         ' AndAlso runs model validation only when the grid is valid. An invalid grid leaves
         ' valvivioErrors empty, so only the grid errors are listed.
         If ValidationHelper.IsValid(CommsServerGrid, errors) AndAlso ApplicationSettings.CommunicationServers.Validate(valvivioErrors) Then
            Try
               ' Selecting the new server raises SelectedServer_SelectionChanged. Validation has
               ' just passed, so that handler binds CommsServerGrid to the new server for editing.
               Dim commsServer = ApplicationSettings.CommunicationServers.Create()
               SelectedServer.SelectedItem = commsServer
            Catch ex As Exception
               Dim message As String = GetResource("AddError", Nothing)
               ' The log gets the full exception text and stack trace, while the user sees only
               ' the localized AddError text.
               ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
               MessageBox.Show(message, Utils.GetResource("CommunicationServer"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
         Else
            ' Each model error is labeled with the instance's Name when its type has a non-blank
            ' Name property, otherwise with its type name. For example, an instance named "Main"
            ' with message "Port required" yields "Main: Port required".
            For Each validationError In valvivioErrors
               Dim name As String
               ' The GetProperty check comes first so that Name is read only from types that have
               ' it.
               If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                  name = $"{validationError.Instance.Name}: {validationError.ErrorMessage}"
               Else
                  name = $"{validationError.Instance.GetType().Name}: {validationError.ErrorMessage}"
               End If
               ' Labels already present are skipped, so the box shows each message once.
               If Not errors.Contains(name) Then
                  errors.Add(name)
               End If
            Next
            Dim newLineErrors As New StringBuilder()
            For Each validationError In errors
               newLineErrors.AppendLine(validationError)
            Next
            MessageBox.Show(newLineErrors.ToString(), GetResource("ApplicationUtilities", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
         End If
      End If
   End Sub

   ''' <summary>
   ''' Deletes a communication server
   ''' </summary>
   Private Sub CommsServerDeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles CommsServerDeleteButton.Click
      Try
         ' The server comes from the clicked button's DataContext, and anything that is not a
         ' CommunicationServer is ignored.
         Dim commsServer = TryCast(sender.DataContext, CommunicationServer)
         If commsServer IsNot Nothing Then
            ' A server for which IsAssigned returns True is refused with a message naming it,
            ' before any confirmation is asked.
            If commsServer.IsAssigned() Then
               MessageBox.Show(String.Format(GetResource("AssignedCommsServer", Nothing), commsServer.Name), Utils.GetResource("CommunicationServer"), MessageBoxButton.OK, MessageBoxImage.Error)
            Else
               If HelperFunctions.ConfirmDelete(Utils.GetResource("CommunicationServer"), commsServer.Name, Nothing, True) Then
                  ApplicationSettings.CommunicationServers.Remove(commsServer)
               End If
            End If
         End If
      Catch ex As Exception
         Dim message As String = GetResource("DeleteError", Nothing)
         ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
         MessageBox.Show(message, Utils.GetResource("CommunicationServer"), MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
   End Sub

   Private Sub SelectedServer_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectedServer.SelectionChanged
      ' SelectionChanged is a bubbling routed event, so the origin check ignores selection changes
      ' from nested selectors. Nothing runs before the page has loaded.
      If IsLoaded AndAlso Equals(e.OriginalSource, SelectedServer) Then
         If SelectedServer.SelectedItem IsNot Nothing Then
            Dim valvivioErrors As New List(Of ValvivioValidationError)
            Dim errors As New List(Of String)
            ' Leaving the edited server is blocked only when the grid holds a server, the new
            ' selection differs from it, and either validation fails. Or, not OrElse, is used so
            ' both checks run and both lists fill.
            If CommsServerGrid.DataContext IsNot Nothing AndAlso TypeOf CommsServerGrid.DataContext Is CommunicationServer AndAlso SelectedServer.SelectedItem <> CommsServerGrid.DataContext AndAlso (Not ValidationHelper.IsValid(CommsServerGrid, errors) Or Not CType(CommsServerGrid.DataContext, CommunicationServer).Validate(valvivioErrors)) Then
               ' The model errors are passed back to the grid's bindings so the failing fields are
               ' marked.
               ValidationHelper.RevalidateBindings(CommsServerGrid, valvivioErrors)
               Dim newLineErrors As New StringBuilder()
               For Each validationError In errors
                  newLineErrors.AppendLine(validationError)
               Next
               ' Model errors are prefixed with the edited server's name, and one whose prefixed
               ' text already appears among the grid errors is not repeated.
               For Each validationError In valvivioErrors
                  Dim error1 = $"{CType(CommsServerGrid.DataContext, CommunicationServer).Name}: {validationError.ErrorMessage}"
                  If Not errors.Contains(error1) Then
                     newLineErrors.AppendLine(error1)
                  End If
               Next
               MessageBox.Show(newLineErrors.ToString(), Utils.GetResource("CommunicationServer"), MessageBoxButton.OK, MessageBoxImage.Error)
               ' Putting the selection back re-raises this handler. The selection then equals
               ' DataContext, so it takes the Else branch and rebinds the same server.
               SelectedServer.SelectedItem = CommsServerGrid.DataContext
            Else
               CommsServerGrid.DataContext = SelectedServer.SelectedItem
            End If
         Else
            ' An empty selection unbinds the grid, leaving no server being edited.
            CommsServerGrid.DataContext = Nothing
         End If
      End If
      ' Marked handled in every case, so the event does not bubble further up.
      e.Handled = True
   End Sub

   ''' <summary>
   ''' Update the mask on the EncryptionKey textbox for the key input
   ''' </summary>
   ''' <param name="sender">The object requesting the update</param>
   ''' <param name="e">Arguments used for the update</param>
   Private Sub EncryptionTypeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles EncryptionTypeComboBox.SelectionChanged
      ' A change with no added item, such as clearing the selection, keeps the previous mask.
      If e.AddedItems.Count > 0 Then
         'Get the number expected based on the encryption type, divide by 4 to account 4 bits for each hex digit
         'This regex expression limits the keycodes to valid Hex codes of the correct amount
         'Mask: ^[a-fA-F\d]{1,xxx}$ =>  64 bit would be {1,16}; 128 {1, 32}; 256 {1, 64}; etc.

         Dim hexPattern = $"^[a-fA-F\d]{{1,{CInt(e.AddedItems(0)) / 4}}}$"
         Valvivio.Masking.SetMask(EncryptionKeyTextBox, hexPattern)
      End If
   End Sub

   ''' <summary>
   ''' Handles the dialog requesting the file path to add
   ''' </summary>
   ''' <param name="sender">The object requesting the addpath</param>
   ''' <param name="e">Arguments used for the addpath</param>
   Private Sub AddPathButton_Click(sender As Object, e As RoutedEventArgs) Handles AddPathButton.Click
      Dim strHeader As String = GetResource("FileOutputPath", Nothing)
      ' A WinForms dialog limited to .csv files. RestoreDirectory puts the process's current
      ' directory back after the dialog closes.
      Dim filePathDialog As New System.Windows.Forms.OpenFileDialog With {
         .Title = strHeader,
         .RestoreDirectory = True,
         .Filter = "csv files (*.csv)|*.csv",
         .FilterIndex = 1
      }

      Try
         Select Case filePathDialog.ShowDialog()
            Case System.Windows.Forms.DialogResult.OK
               ' Only OK stores a path, and it is written onto the server currently selected in
               ' SelectedServer; Cancel changes nothing.
               CType(SelectedServer.SelectedItem, CommunicationServer).OutputFilePath = filePathDialog.FileName
         End Select
      Catch
         ' On an exception, the format message appears only when the chosen name does not end in
         ' CSV in any letter case; otherwise the exception produces no message.
         If filePathDialog.FileName.ToString().Substring(filePathDialog.FileName.ToString().Length - 3).ToUpper() <> "CSV" Then
            MessageBox.Show(GetResource("IncorrectCSVFileFormat", Nothing), strHeader, MessageBoxButton.OK, MessageBoxImage.Error)
         End If
      End Try
   End Sub

   Private Sub GenerateEncryptionKey_Click(sender As Object, e As RoutedEventArgs)
      ' Generates a key for the server bound to the clicked button; other DataContexts are
      ' ignored.
      Dim commServer As CommunicationServer = TryCast(sender.DataContext, CommunicationServer)
      If commServer IsNot Nothing Then
         commServer.GenerateEncryptionKey()
      End If
   End Sub

#End Region

#Region "Logging Reasons"

   Private Sub LoggingReasonAddButton_Click(sender As Object, e As RoutedEventArgs) Handles LoggingReasonAddButton.Click
      Try
         ApplicationSettings.LoggingReasons.CreateLoggingReason()
      Catch ex As SecurityException
         ' A SecurityException gets a permission message and is not logged; every other failure is
         ' logged.
         MessageBox.Show(String.Format(GetResource("NoPermissionToAdd", Nothing), Utils.GetResource("LoggingReason")), Utils.GetResource("LoggingReason"), MessageBoxButton.OK, MessageBoxImage.Error)
      Catch ex As Exception
         Dim message As String = GetResource("AddError", Nothing)
         ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
         MessageBox.Show(message, Utils.GetResource("LoggingReason"), MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
   End Sub

   Private Sub LoggingReasonDeleteButton_Click(sender As Object, e As RoutedEventArgs)
      Try
         Dim loggingReason As LoggingReason = TryCast(sender.DataContext, LoggingReason)
         If loggingReason IsNot Nothing Then
            ' The confirmation names the logging reason by its Reason text.
            If HelperFunctions.ConfirmDelete(Utils.GetResource("LoggingReason"), loggingReason.Reason, Nothing, True) Then
               ApplicationSettings.LoggingReasons.Remove(loggingReason)
            End If
         End If
      Catch ex As SecurityException
         MessageBox.Show(String.Format(GetResource("NoPermissionToDelete", Nothing), Utils.GetResource("LoggingReason")), Utils.GetResource("LoggingReason"), MessageBoxButton.OK, MessageBoxImage.Error)
      Catch ex As InvalidOperationException
         ' An InvalidOperationException's own message is shown to the user unchanged and is not
         ' logged.
         MessageBox.Show(ex.Message, Utils.GetResource("LoggingReason"), MessageBoxButton.OK, MessageBoxImage.Error)
      Catch ex As Exception
         Dim message As String = GetResource("DeleteError", Nothing)
         ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
         MessageBox.Show(message, Utils.GetResource("LoggingReason"), MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
   End Sub

#End Region

   Private Sub CredentialTypeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CredentialTypeComboBox.SelectionChanged
      ' Nothing happens until the Credentials element exists.
      If Credentials IsNot Nothing Then
         'We need to update the binding target of the enabled credential fields
         Credentials.GetBindingExpression(IsEnabledProperty).UpdateTarget()
         ' Index 0 clears the username and password boxes.
         ' UseNonDefaultCredentialsCheckBox_Unchecked sets index 0, so unchecking clears them
         ' through this handler whenever the index actually changes.
         If CredentialTypeComboBox.SelectedIndex = 0 Then
            SMTPPasswordBox.Clear()
            UsernameTextBox.Clear()
         End If
      End If
   End Sub

   Private Sub DeleteSMTPButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteSMTPButton.Click
      ' The database connection is checked before the role and the confirmation, so an offline
      ' user gets the connection message first.
      If Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
         Dim typeString As String = GetResource("SMTPSettings", Nothing)
         Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
         ' Only users in the Master role may delete the SMTP settings.
         If Not principal.IsInRole("Master") Then
            MessageBox.Show(String.Format(GetResource("NoPermissionToDelete", Nothing), typeString), typeString, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
         End If
         ' The settings come from the SMTP object bound to SMTPSetup; if none is bound, the click
         ' does nothing.
         Dim SMTPSettings = TryCast(SMTPSetup.DataContext, SMTP)
         If SMTPSettings Is Nothing Then Return
         If HelperFunctions.ConfirmDeleteType(typeString, Nothing) Then
            Try
               Using New WaitCursor()
                  ' The wait cursor stays up for the whole delete, and the test address box is
                  ' cleared only when Delete returns.
                  SMTPSettings.Delete(True)
                  AddressTo.Clear()
               End Using
            Catch ex As SecurityException
               MessageBox.Show(String.Format(GetResource("NoPermissionToDelete", Nothing), typeString), typeString, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
               ' On any failure other than a permission error, RejectChanges is called on the
               ' settings before the error is logged and shown.
               SMTPSettings.RejectChanges()
               Dim message As String = GetResource("DeleteError", Nothing)
               ErrorManagement.LogError($"Delete Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
               MessageBox.Show(message, typeString, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
         End If
      Else
         MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
      End If
   End Sub

   Private Sub SMTPPasswordBox_LostFocus(sender As Object, e As RoutedEventArgs) Handles SMTPPasswordBox.LostFocus
      ' PasswordBox.Password is not a dependency property and cannot be data-bound, so the text is
      ' copied into SMTP.Password by hand; it reaches the model only when the box loses focus.
      Dim pwdBox As PasswordBox = CType(e.OriginalSource, PasswordBox)
      CType(SMTPSetup.DataContext, SMTP).Password = pwdBox.Password
   End Sub

   Private Sub TestButton_Click(sender As Object, e As RoutedEventArgs) Handles TestButton.Click
      Dim strHeader As String = GetResource("SMTP", Nothing)

      Try
         ' Sends to whatever is typed in AddressTo using the bound SMTP object, and any
         ' exception's message is shown directly.
         CType(SMTPSetup.DataContext, SMTP).SendTestEmail(AddressTo.Text)
         MessageBox.Show(GetResource("TestEmailSentSuccessfully", Nothing), strHeader, MessageBoxButton.OK, MessageBoxImage.Information)
      Catch ex As Exception
         MessageBox.Show(ex.Message, strHeader, MessageBoxButton.OK, MessageBoxImage.Error)
      End Try
   End Sub

   Private Sub UseNonDefaultCredentialsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles UseNonDefaultCredentialsCheckBox.Checked
      ' Checking enables the credential type controls only once Credentials exists, while
      ' unchecking always disables them.
      If Credentials IsNot Nothing Then
         CredentialTypeLabel.IsEnabled = True
         CredentialTypeComboBox.IsEnabled = True
      End If
   End Sub

   Private Sub UseNonDefaultCredentialsCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles UseNonDefaultCredentialsCheckBox.Unchecked
      CredentialTypeLabel.IsEnabled = False
      CredentialTypeComboBox.IsEnabled = False
      CredentialTypeComboBox.SelectedIndex = 0
   End Sub

   Private Sub ADSyncButton_Click(sender As Object, e As RoutedEventArgs) Handles ADSyncButton.Click
      ' The wait cursor covers the whole group lookup. When sync is disabled, the user gets an
      ' information message and no lookup runs.
      Using New WaitCursor()
         Dim activeDirectorySettings = TryCast(ADGrid.DataContext, ADAgent)
         If activeDirectorySettings IsNot Nothing Then
            If activeDirectorySettings.SyncEnabled Then
               activeDirectorySettings.FindAllValvivioGroupUsers()
            Else
               HelperFunctions.DisplayInfoMessage(Utils.GetResource("SyncDisabled"), GetResource("Sync", Nothing))
            End If
         End If
      End Using
   End Sub

   Private Sub CredentialTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
      ' Each item is cast to Enum and then to CredentialType to decide whether the view keeps it.
      Select Case CType(TryCast(e.Item, [Enum]), Enums.CredentialType)
         ' Symelor credentials are offered only in integrated mode. Both HID Global types are
         ' always hidden, and every other type is shown.
         Case Enums.CredentialType.SymelorIntegratedCredential17Byte
            ' The setting is read when the filter runs, so a later change to it shows only after
            ' the view is refreshed.
            e.Accepted = ApplicationSettings.AppSettings.SymelorIntegratedMode
         Case Enums.CredentialType.HIDGlobalCredentials, Enums.CredentialType.HIDGlobalMobileCredentials
            e.Accepted = False
         Case Else
            e.Accepted = True
      End Select
   End Sub

#End Region

   Public ReadOnly Property GatewayTypes() As GatewayTypeVM
      Get
         ' The view model is created on first access, so the handler is attached once.
         If _gatewayTypes Is Nothing Then
            _gatewayTypes = New GatewayTypeVM()
            ' Any PropertyChanged from the view model, such as a new SelectedType, closes the type
            ' drop-down and adds a gateway of the selected type.
            AddHandler _gatewayTypes.PropertyChanged, AddressOf SelectedGatewayTypeChanged
         End If
         Return _gatewayTypes
      End Get
   End Property

   Private Sub SelectedGatewayTypeChanged(sender As Object, e As PropertyChangedEventArgs)
      GatewayTypeButton.IsOpen = False
      AddGatewayCommand_Executed()
   End Sub

   Private Sub AddGatewayCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
      ' The add command is always enabled; the checks happen when it runs.
      e.CanExecute = True
   End Sub

   Private Sub AddGatewayCommand_Executed()
      Dim errors As New List(Of String)
      Dim valvivioErrors As New List(Of ValvivioValidationError)
      ' Follows the same path as adding a server: check the grid, then the collection, then create
      ' and select, or show the collected errors.
      If (ApplicationSettings.Gateways IsNot Nothing) Then
         If ValidationHelper.IsValid(GatewaySetup, errors) AndAlso
               ApplicationSettings.Gateways.Validate(valvivioErrors) Then
            Try
               ' The gateway is created with the type chosen in GatewayTypes and then selected in
               ' SelectedGateway.
               Dim gateway = ApplicationSettings.Gateways.Create(GatewayTypes.SelectedType)
               SelectedGateway.SelectedItem = gateway
            Catch ex As SecurityException
               Dim hardwareTitle As String = GetResource("Hardware", Nothing)
               Dim message As String = String.Format(GetResource("NoPermissionToAdd", Nothing), hardwareTitle)
               MessageBox.Show(message, hardwareTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
               Dim message As String = GetResource("AddError", Nothing)
               ErrorManagement.LogError($"Add Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
               MessageBox.Show(message, Utils.GetResource("Gateway"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
         Else
            ' Model errors are labeled and de-duplicated the same way as in
            ' CommsServerAddButton_Click, then shown in one box.
            For Each validationError In valvivioErrors
               Dim name As String
               If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                  name = $"{validationError.Instance.Name}: {validationError.ErrorMessage}"
               Else
                  name = $"{validationError.Instance.GetType().Name}: {validationError.ErrorMessage}"
               End If
               If Not errors.Contains(name) Then
                  errors.Add(name)
               End If
            Next
            Dim newLineErrors As New StringBuilder()
            For Each validationError In errors
               newLineErrors.AppendLine(validationError)
            Next
            MessageBox.Show(newLineErrors.ToString(), GetResource("ApplicationUtilities", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
         End If
      End If
   End Sub

End Class
