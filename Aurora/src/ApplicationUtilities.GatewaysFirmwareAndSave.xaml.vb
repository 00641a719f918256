' Code-behind for a settings page that manages gateways and their routers, imports and deletes
' firmware entries, and saves all application settings in one pass. The gateway handlers edit the
' shared gateway collection and keep a single setup panel bound to the selected gateway, refusing
' to switch while the current one has errors. The firmware handlers read files picked in a dialog
' and pass their contents to the shared settings store. Save checks the database connection,
' validates every settings section on screen and in the model, and writes only when all checks
' pass. After a concurrency conflict it refreshes and may call itself again.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Security
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml
Imports Valvivio.BaseClassLibrary
Imports Valvivio.Enums
Imports Valvivio.Communications.SolusLibrary.Util
Imports Telerik.Windows.Controls

Partial Public Class ApplicationUtilities
    Inherits System.Windows.Controls.Page
    Implements INotifyPropertyChanged

#Region "Gateways Tab"
    ''' <summary>
    ''' Deletes the gateway bound to the clicked row. A gateway whose IsAssigned reports true is
    ''' never removed; the user only gets an error. Otherwise removal from the shared collection
    ''' happens only after the user confirms.
    ''' </summary>
    Private Sub DeleteGateway_Click(sender As Object, e As RoutedEventArgs) Handles DeleteGateway.Click
        Try
            ' sender is an Object, so DataContext is resolved late-bound; a row whose context is
            ' not a Gateway leaves the handler doing nothing.
            Dim gatewayItem = TryCast(sender.DataContext, Gateway)
            If gatewayItem IsNot Nothing Then
                If gatewayItem.IsAssigned() Then
                    MessageBox.Show(String.Format(ResourceTools.GetResource("AssignedGateway"), CType(gatewayItem, Device).Name), Utils.GetResource("Gateway"), MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    If HelperFunctions.ConfirmDelete(Utils.GetResource("Gateway"), CType(gatewayItem, Device).Name, Nothing, True) Then
                        ApplicationSettings.Gateways.Remove(gatewayItem)
                    End If
                End If
            End If
        Catch ex As SecurityException
            ' A permission failure gets its own message, titled with the hardware resource instead
            ' of the gateway one.
            Dim Title As String = ResourceTools.GetResource("Hardware")
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToDelete"), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim msg As String = ResourceTools.GetResource("DeleteError")
            ErrorManagement.LogError(String.Concat(ResourceTools.GetResource("DeleteError"), Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
            MessageBox.Show(msg, Utils.GetResource("Gateway"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the setup panel bound to the gateway selected in the list. It blocks moving to another
    ''' gateway while the one being edited fails validation.
    ''' </summary>
    Private Sub SelectedGateway_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SelectedGateway.SelectionChanged
        ' SelectionChanged is a routed event and also bubbles up from selectors nested inside the
        ' panel. Comparing OriginalSource with the list means only the list's own selection
        ' changes are handled.
        If IsLoaded AndAlso Object.Equals(e.OriginalSource, SelectedGateway) Then
            If SelectedGateway.SelectedItem IsNot Nothing Then
                Dim configErrors = New List(Of ValvivioValidationError)
                Dim bindingErrors = New List(Of String)

                ' The check runs only when the selection actually moves away from the edited
                ' gateway. Or, not OrElse, is used so both validations always run and both error
                ' lists get filled.
                If GatewaySetup.DataContext IsNot Nothing AndAlso TypeOf GatewaySetup.DataContext Is Gateway AndAlso SelectedGateway.SelectedItem <> GatewaySetup.DataContext AndAlso
                   (Not ValidationHelper.IsValid(GatewaySetup, bindingErrors) Or Not DirectCast(GatewaySetup.DataContext, Gateway).Validate(configErrors)) Then
                    ' Pushes the model errors back onto the panel's bindings so the faulty fields
                    ' are marked.
                    ValidationHelper.RevalidateBindings(GatewaySetup, configErrors)
                    Dim sb As New StringBuilder()

                    For Each str As String In bindingErrors
                        sb.AppendLine(str)
                    Next

                    ' A model error is shown as "GatewayName: message" and is skipped when the
                    ' same text already came from the binding errors. Duplicates among the model
                    ' errors themselves are kept.
                    For Each kvError In configErrors
                        Dim str = String.Format("{0}: {1}", CType(GatewaySetup.DataContext, Gateway).Name, kvError.ErrorMessage)
                        If Not bindingErrors.Contains(str) Then sb.AppendLine(str)
                    Next

                    MessageBox.Show(sb.ToString(), Utils.GetResource("Gateway"), MessageBoxButton.OK, MessageBoxImage.Error)
                    ' Putting the selection back raises SelectionChanged again. On that pass
                    ' SelectedItem equals the DataContext, so the else branch simply rebinds the
                    ' same gateway and no loop results.
                    SelectedGateway.SelectedItem = GatewaySetup.DataContext
                Else
                    GatewaySetup.DataContext = SelectedGateway.SelectedItem
                End If
            Else
                GatewaySetup.DataContext = Nothing
            End If
        End If
        ' Stops the event from bubbling further up the tree, whichever branch ran.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Applies the state of the "all channels" check box to every channel of the selected gateway
    ''' in one call.
    ''' </summary>
    Private Sub AllChannels_Click(sender As Object, e As RoutedEventArgs)
        Dim button As CheckBox = TryCast(sender, CheckBox)
        Dim currentGateway = CType(SelectedGateway.SelectedItem, Gateway)

        If button IsNot Nothing AndAlso currentGateway IsNot Nothing Then
            currentGateway.ChangeAllChannelSelection(button.IsChecked.Value)
        End If
    End Sub

    Private Sub ChannelChecked(sender As Object, e As RoutedEventArgs)
        Dim currentGateway = CType(SelectedGateway.SelectedItem, Gateway)

        If currentGateway IsNot Nothing Then
            ' The master box is checked only when all fifteen channel flags, 11 through 25, are
            ' true. With channel 18 cleared and the other fourteen set, it ends up unchecked.
            If currentGateway.Channel11 AndAlso currentGateway.Channel12 AndAlso currentGateway.Channel13 AndAlso currentGateway.Channel14 AndAlso currentGateway.Channel15 AndAlso currentGateway.Channel16 AndAlso currentGateway.Channel17 AndAlso currentGateway.Channel18 AndAlso currentGateway.Channel19 AndAlso currentGateway.Channel20 AndAlso currentGateway.Channel21 AndAlso currentGateway.Channel22 AndAlso currentGateway.Channel23 AndAlso currentGateway.Channel24 AndAlso currentGateway.Channel25 Then
                AllChannels.IsChecked = True
            Else
                AllChannels.IsChecked = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing any single channel is enough to clear the master box, so no flags need to be
    ''' checked here.
    ''' </summary>
    Private Sub ChannelUnchecked(sender As Object, e As RoutedEventArgs)
        AllChannels.IsChecked = False
    End Sub

    ''' <summary>
    ''' Sends the configuration to the gateway of the clicked row. On success it offers to restart
    ''' the related services, and on failure it names the gateway in the error.
    ''' </summary>
    Private Sub Configure(ByVal sender As Object, e As RoutedEventArgs)
        Dim Title As String = ResourceTools.GetResource("Gateway")
        Try
            Dim gatewayItem = TryCast(sender.DataContext, Gateway)
            If gatewayItem IsNot Nothing Then
                ' The wait cursor is disposed at the end of the Using block, which restores the
                ' cursor even when Configure throws.
                Using New WaitCursor
                    If gatewayItem.Configure() Then
                        ' The prompt defaults to No, so services are restarted only when the user
                        ' picks Yes.
                        If MessageBox.Show(String.Format(ResourceTools.GetResource("GatewayConfigured"), Environment.NewLine), Title, MessageBoxButton.YesNo, MessageBoxImage.Information, MessageBoxResult.No) = MessageBoxResult.Yes Then
                            EPlexIntegration.RestartEPlexServices()
                        End If
                    Else
                        HelperFunctions.DisplayErrorMessage($"{ResourceTools.GetResource("FailedtoConfigure")} {CType(gatewayItem, Device).Name}", Title)
                    End If
                End Using
            End If
        Catch ex As Exception
            ' The user sees the inner exception's message when there is one, because it is usually
            ' more specific. The log always gets the full outer exception.
            Dim innerMessage = If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message)
            ErrorManagement.LogError(String.Concat(Title, Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
            HelperFunctions.DisplayErrorMessage(innerMessage, Title)
        End Try
    End Sub

    ''' <summary>
    ''' Removes a router by taking it out of its parent's Routers collection, with no confirmation
    ''' step. The router's Parent must be a Gateway, and any failure, including a null parent, ends
    ''' in the generic delete error.
    ''' </summary>
    Private Sub DeleteRouter(sender As Object, e As RoutedEventArgs)
        Try
            Dim selectedRouter = TryCast(sender.DataContext, Router)
            If selectedRouter IsNot Nothing Then
                Dim parentGateway = CType(selectedRouter.Parent, Gateway)
                parentGateway.Routers.Remove(selectedRouter)
            End If
        Catch ex As Exception
            Dim msg As String = ResourceTools.GetResource("DeleteError")
            ErrorManagement.LogError(String.Concat(ResourceTools.GetResource("DeleteError"), Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
            MessageBox.Show(msg, ResourceTools.GetResource("Router"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
#End Region

#Region "ePlex Firmware Updates Tab"
    ''' <summary>
    ''' Shared, so every instance of the page reads the same collection of firmware view models.
    ''' </summary>
    Public Shared ReadOnly Property EPlexMultiSegmentFirmwareFiles As ObservableCollection(Of EPlexFirmwareViewModel)
        Get
            Return _ePlexMultiSegmentFirmwareVMs
        End Get
    End Property

    ''' <summary>
    ''' Imports firmware entries from an XML file in which each entry carries its name, family,
    ''' version and base64 file contents. Every entry found is inserted into the settings store.
    ''' </summary>
    Private Sub PickEPlexFirmwareLegacy_Click(sender As Object, e As RoutedEventArgs)
        Dim bstrTitle = ResourceTools.GetResource("EPlexFirmwareSelection")
        Dim FileDialog As New Forms.OpenFileDialog With {
         .Title = bstrTitle,
         .RestoreDirectory = True,
         .Filter = "xml files (*.xml)|*.xml",
         .FilterIndex = 1
          }

        Try
            ' Any dialog result other than None passes this test, so the file-name check below is
            ' the remaining guard before the file is loaded.
            If CInt(FileDialog.ShowDialog()) <> 0 Then
                If FileDialog.SafeFileName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(FileDialog.SafeFileName) Then
                    Dim xmlFirmwareDoc = New XmlDocument()
                    xmlFirmwareDoc.Load(FileDialog.FileName)
                    ' The XPath matches Type elements that are children of a Firmware element at
                    ' any depth. A file with none of them imports nothing and raises no error.
                    Dim firmwareNodes As XmlNodeList = xmlFirmwareDoc.SelectNodes("//Firmware/Type")
                    For Each node As XmlNode In firmwareNodes
                        Dim firmwareName = node.Attributes("name").Value
                        ' The family attribute and the element text are parsed as 16-bit integers
                        ' and cast to enums. For example, family="3" becomes family value 3. Text
                        ' that is not a number throws and ends in the generic catch.
                        Dim firmwareFamily = CType(Convert.ToInt16(node.Attributes("family").Value), EPlexFirmwareFamilyTypes)
                        Dim firmwareType = CType(Convert.ToInt16(node.InnerText), EPlexFirmwareFileTypes)
                        Dim version = node.Attributes("version").Value
                        ' The file attribute holds the binary firmware as base64. Invalid base64
                        ' or a missing attribute throws and stops the loop, but entries inserted
                        ' before that point stay inserted.
                        Dim data = Convert.FromBase64String(node.Attributes("file").Value)
                        ApplicationSettings.InsertEPlexFirmware(firmwareName, firmwareType, firmwareFamily, version, data, True)
                    Next
                End If
            End If
        Catch ex As SecurityException
            MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToAdd"), ResourceTools.GetResource("Firmware")), bstrTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            ' Decides which message to show from the last three characters of the chosen path, in
            ' upper case. "fw.xml" gives "XML", so the error is logged and reported as an import
            ' failure. Any other ending shows the file-format message without logging.
            If FileDialog.FileName.ToString().Substring(FileDialog.FileName.ToString().Length - 3).ToUpper() <> "XML" Then
                MessageBox.Show(ResourceTools.GetResource("IncorrectCSVFileFormat"), bstrTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ErrorManagement.LogError(String.Format("E-Plex Firmware Selection Error{0}{1}{0}{2}", Environment.NewLine, ex.ToString(), ex.StackTrace))
                MessageBox.Show(ResourceTools.GetResource("ErrorImportFirmware"), bstrTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Replaces the firmware of the row whose command was run with a binary file picked by the
    ''' user. The row's type and family are reused, and a fixed version number is passed.
    ''' </summary>
    Private Sub InsertEPlexFirmware_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Dim firmwareFile As EPlexFirmwareViewModel = DirectCast(CType(e.OriginalSource, FrameworkElement).DataContext, EPlexFirmwareViewModel)
        If firmwareFile IsNot Nothing Then
            Try
                Dim OpenDialog As New Forms.OpenFileDialog With {
                    .Title = ResourceTools.GetResource("EPlexFirmwareSelection"),
                     .RestoreDirectory = True,
                     .Filter = "enc2 files (*.enc2)|*.enc2|encX files (*.encX)|*.encX",
                     .FilterIndex = 1
                   }
                If CInt(OpenDialog.ShowDialog()) <> 0 Then
                    If OpenDialog.SafeFileName IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(OpenDialog.SafeFileName) Then
                        ' The whole file is read into memory and handed to the store as a byte
                        ' array.
                        Dim data As Byte() = IO.File.ReadAllBytes(OpenDialog.InitialDirectory + OpenDialog.FileName)
                        ApplicationSettings.InsertEPlexFirmware(OpenDialog.SafeFileName, firmwareFile.Type, firmwareFile.Family, 1.1, data, False)
                        ' Runs GetFirmware on the row's view model after the insert, as the delete
                        ' handler also does for view-model rows.
                        firmwareFile.GetFirmware()
                    End If
                End If
            Catch ex As Exception
                Dim msg As String = ResourceTools.GetResource("AddError")
                ErrorManagement.LogError(String.Concat("Add Error", Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
                MessageBox.Show(msg, Utils.GetResource("Firmware"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub
    ''' <summary>
    ''' The command is always enabled; the Executed handler checks whether a row is present.
    ''' </summary>
    Private Sub InsertEPlexFirmware_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub

    ''' <summary>
    ''' Handles delete for two kinds of row context: firmware view models and plain firmware
    ''' entries. Any other DataContext is ignored.
    ''' </summary>
    Private Sub DeleteEPlexFirmware_Executed(ByVal sender As Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
        Try
            If TypeOf CType(e.OriginalSource, FrameworkElement).DataContext Is EPlexFirmwareViewModel Then
                Dim firmwareViewModel As EPlexFirmwareViewModel = DirectCast(CType(e.OriginalSource, FrameworkElement).DataContext, EPlexFirmwareViewModel)
                ApplicationSettings.DeleteEPlexFirmware(firmwareViewModel.Firmware)
                ' Only the view-model branch calls GetFirmware after the delete; the plain-entry
                ' branch just deletes.
                firmwareViewModel.GetFirmware()
            ElseIf TypeOf CType(e.OriginalSource, FrameworkElement).DataContext Is EPlexFirmware Then
                Dim firmwareFile As EPlexFirmware = DirectCast(CType(e.OriginalSource, FrameworkElement).DataContext, EPlexFirmware)
                ApplicationSettings.DeleteEPlexFirmware(firmwareFile)
            End If
        Catch ex As Exception
            Dim msg As String = ResourceTools.GetResource("DeleteError")
            ErrorManagement.LogError(String.Concat("Delete Error", Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
            MessageBox.Show(msg, Utils.GetResource("Firmware"), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub
    Private Sub DeleteEPlexFirmware_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        e.CanExecute = True
    End Sub
#End Region

#Region "Save"
    ''' <summary>
    ''' Validates and writes all application settings. Returns True only when SaveSettings
    ''' completed, either directly or through the retry after a concurrency conflict.
    ''' </summary>
    Public Function Save() As Boolean
        ' Stops before any validation when the database cannot be reached, so nothing on the page
        ' changes.
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        Dim saved = False

        Dim configErrors As New List(Of String)
        Dim configInstanceErrors = New List(Of ValvivioValidationError)

        ' All eight collections must be present. If any is Nothing, nothing is validated or saved
        ' and the function returns False without a message.
        If ApplicationSettings.PersonTypes IsNot Nothing And ApplicationSettings.LoggingReasons IsNot Nothing And ApplicationSettings.SMTP IsNot Nothing And ApplicationSettings.AppSettings IsNot Nothing And ApplicationSettings.ADAgentSettings IsNot Nothing And ApplicationSettings.CommunicationServers IsNot Nothing And
            ApplicationSettings.Gateways IsNot Nothing AndAlso ApplicationSettings.EPlexFirmwareFiles IsNot Nothing Then

            ' Or is used throughout so all fourteen checks run, seven on the UI bindings and seven
            ' on the model. The user then sees every section's errors at once instead of only the
            ' first one.
            If Not ValidationHelper.IsValid(PersonTypeGridView, configErrors) Or
               Not ValidationHelper.IsValid(LoggingReasonsItemsControl, configErrors) Or
               Not ValidationHelper.IsValid(SMTPSetup, configErrors) Or
               Not ValidationHelper.IsValid(MiscSettings, configErrors) Or
               Not ValidationHelper.IsValid(CommsServerGrid, configErrors) Or
               Not ValidationHelper.IsValid(ADGrid, configErrors) Or
               Not ValidationHelper.IsValid(GatewaySetup, configErrors) Or
               Not ApplicationSettings.PersonTypes.Validate(configInstanceErrors) Or
               Not ApplicationSettings.LoggingReasons.Validate(configInstanceErrors) Or
               Not ApplicationSettings.AppSettings.Validate(configInstanceErrors) Or
               Not ApplicationSettings.SMTP.Validate(configInstanceErrors) Or
               Not ApplicationSettings.ADAgentSettings.Validate(configInstanceErrors) Or
               Not ApplicationSettings.CommunicationServers.Validate(configInstanceErrors) Or
               Not ApplicationSettings.Gateways.Validate(configInstanceErrors) Then
                ' Each section's bindings are revalidated against the model errors so the
                ' offending fields are highlighted in every tab.
                ValidationHelper.RevalidateBindings(PersonTypeGridView, configInstanceErrors)
                ValidationHelper.RevalidateBindings(LoggingReasonsItemsControl, configInstanceErrors)
                ValidationHelper.RevalidateBindings(SMTPSetup, configInstanceErrors)
                ValidationHelper.RevalidateBindings(MiscSettings, configInstanceErrors)
                ValidationHelper.RevalidateBindings(CommsServerGrid, configInstanceErrors)
                ValidationHelper.RevalidateBindings(ADGrid, configInstanceErrors)
                ValidationHelper.RevalidateBindings(GatewaySetup, configInstanceErrors)

                For Each kvError In configInstanceErrors
                    Dim str As String
                    ' Chooses the label for each model error. An instance with a non-blank Name
                    ' shows that name, for example "Gateway A: message". An AppSettings instance
                    ' shows a localized label. Anything else shows its type name.
                    If kvError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(kvError.Instance.Name) Then
                        str = String.Format("{0}: {1}", kvError.Instance.Name, kvError.ErrorMessage)
                    Else
                        If kvError.Instance.GetType().Name = "AppSettings" Then
                            str = String.Format("{0}: {1}", Utils.GetResource("AppSettings"), kvError.ErrorMessage)
                        Else
                            str = String.Format("{0}: {1}", kvError.Instance.GetType().Name, kvError.ErrorMessage)
                        End If
                    End If

                    ' Binding errors come first in the list, and a model error is appended only if
                    ' the same text is not already there.
                    If Not configErrors.Contains(str) Then
                        configErrors.Add(str)
                    End If
                Next

                Dim sb As New StringBuilder()
                For Each str As String In configErrors
                    sb.AppendLine(str)
                Next

                ' Title is the page's own title.
                MessageBox.Show(sb.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                Try
                    ' saved is set only after SaveSettings returns without throwing, so every
                    ' catch below leaves it False unless the retry succeeds.
                    ApplicationSettings.SaveSettings()
                    saved = True
                Catch ex As ValvivioValidationException
                    ' Errors raised during the write are mapped back onto the same seven sections
                    ' as pre-save validation errors.
                    ValidationHelper.RevalidateBindings(PersonTypeGridView, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(LoggingReasonsItemsControl, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(SMTPSetup, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(MiscSettings, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(CommsServerGrid, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(ADGrid, ex.InvalidPropertyErrors)
                    ValidationHelper.RevalidateBindings(GatewaySetup, ex.InvalidPropertyErrors)

                    MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As SecurityException
                    MessageBox.Show(String.Format(ResourceTools.GetResource("NoPermissionToEdit"), Title), Title, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As ValvivioConcurrencyException
                    ' On a concurrency conflict all eight collections are refreshed, including the
                    ' output module columns, which are not validated above. The user's answer
                    ' decides the Refresh argument.
                    Dim ConcurrencyChangeTitle As String = ResourceTools.GetResource("ConcurrencyExceptionTitle")
                    Dim ConcurrencyChangemsg As String = ResourceTools.GetResource("ConcurrencyExceptionMessage")
                    Dim r = MessageBox.Show(ConcurrencyChangemsg, ConcurrencyChangeTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                    ' Answering No refreshes with False and ends the save with saved still False.
                    If r = MessageBoxResult.No Then
                        ApplicationSettings.PersonTypes.Refresh(False)
                        ApplicationSettings.LoggingReasons.Refresh(False)
                        ApplicationSettings.SMTP.Refresh(False)
                        ApplicationSettings.AppSettings.Refresh(False)
                        ApplicationSettings.CommunicationServers.Refresh(False)
                        ApplicationSettings.ADAgentSettings.Refresh(False)
                        ApplicationSettings.Gateways.Refresh(False)
                        ApplicationSettings.OutputModuleColumns.Refresh(False)
                    Else
                        ApplicationSettings.PersonTypes.Refresh(True)
                        ApplicationSettings.LoggingReasons.Refresh(True)
                        ApplicationSettings.SMTP.Refresh(True)
                        ApplicationSettings.AppSettings.Refresh(True)
                        ApplicationSettings.CommunicationServers.Refresh(True)
                        ApplicationSettings.ADAgentSettings.Refresh(True)
                        ApplicationSettings.Gateways.Refresh(True)
                        ApplicationSettings.OutputModuleColumns.Refresh(True)
                        ' Answering Yes refreshes with True and then runs the whole save again,
                        ' including the connection check and validation. saved takes the result of
                        ' that nested call, and a repeated conflict prompts the user again.
                        saved = Save()
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    MessageBox.Show(ResourceTools.GetResource("DatabaseConnectionSaveFail"), ResourceTools.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim msg As String = ResourceTools.GetResource("SaveError")
                    ErrorManagement.LogError(String.Concat("Save Error", Environment.NewLine, ex.ToString(), Environment.NewLine, ex.StackTrace))
                    MessageBox.Show(msg, Title, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If

        ' These follow-up steps run only after a successful write.
        If saved Then

            SymelorModeChkEnabledState()

            ' RefreshTimerValue holds the refresh time last known to the page. When the saved
            ' value differs, the user is told, and the cached value is re-read from the text box.
            ' For example, cached 30, saved 60 and text "60" shows the message and caches 60. Text
            ' that does not parse sets it to 0.
            If RefreshTimerValue <> ApplicationSettings.AppSettings.RefreshTime Then
                MessageBox.Show(ResourceTools.GetResource("RefreshTimerMessage"), Title, MessageBoxButton.OK, MessageBoxImage.Asterisk)
                Integer.TryParse(RefreshTimeTextBox.Text, RefreshTimerValue)
            End If

            ' Clears the pending flag once the settings that include it have been written.
            If ComplexPasswordsEnabledNotSaved Then
                ComplexPasswordsEnabledNotSaved = False
            End If
        End If

        Return saved
    End Function
#End Region

End Class
