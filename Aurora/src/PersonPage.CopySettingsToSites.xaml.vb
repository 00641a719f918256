' Handles the person page's last-update button and the flow that copies one site's credential
' settings to other chosen sites. The copy flow runs as follows. A credential site's button is
' clicked, and the settings and assignment are validated. A site-selection dialog is shown
' modally, and its choices are stored in page fields (credSiteSettings, sitesToCloneTo and the
' three paste behaviours) before a fresh BackgroundWorker starts. DoWork reads those fields,
' detaches person listeners on the UI thread, shows the progress window and clones the settings.
' The completed handler re-attaches listeners, pushes each resulting setting into the matching
' credential site view model and closes the progress window, so the fields must be set before
' RunWorkerAsync.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Partial Public Class PersonPage
    Inherits Page
    Implements INotifyPropertyChanged

#Region "Subs"

    ''' <summary>
    ''' Builds a multi-line message with the person's name, last-update time and user. Users in the
    ''' View-Credentials role also get one block per credential with its card number and update
    ''' details.
    ''' </summary>
    Private Sub LastUpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles LastUpdateButton.Click
        Dim createdString As String = Utils.GetResource("LastUpdate")
        Dim createdByString As String = Utils.GetResource("LastUpdateBy")
        Dim caption As String = String.Format("{0} {1}", Utils.GetResource("Person"), Utils.GetResource("LastUpdate"))
        ' Placeholder {0} is the newline, so the name and surname sit on the first line, then
        ' "LastUpdate:  value" and "LastUpdateBy:  value" each on their own line.
        Dim msg As String = String.Format("{1} {2}{0}{3}:  {4}{0}{5}:  {6}", Environment.NewLine,
                                                                             _person.GivenName, _person.Surname, createdString, _person.LastUpdate, createdByString, _person.LastUpdateBy)
        If _currentPrincipal.IsInRole("View-Credentials") Then
            Dim credMsg As String = String.Empty
            For Each cred As Credential In _person.Credentials
                ' Each credential starts with {0}{0}, a blank line before its card number, so
                ' blocks stay apart. With no credentials, credMsg stays empty and the shown text
                ' equals the person-only message.
                credMsg &= String.Format("{0}{0}{1} {0}{2}:  {3}{0}{4}:  {5}", Environment.NewLine, cred.CardNumber, createdString, cred.LastUpdate, createdByString, cred.LastUpdateBy)
            Next
            MessageBox.Show(msg & credMsg, caption)
        Else
            MessageBox.Show(msg, caption)
        End If
    End Sub

    ''' <summary>
    ''' Acts only when the clicked element's DataContext is a CredentialSiteViewModel; any other
    ''' sender does nothing. The chosen settings go into credSiteSettings because the worker and the
    ''' completed handler read that field later.
    ''' </summary>
    Private Sub CopySettingsToSites_Click(sender As Object, e As RoutedEventArgs)
        If TypeOf DirectCast(sender, FrameworkElement).DataContext Is CredentialSiteViewModel Then
            credSiteSettings = DirectCast(DirectCast(sender, FrameworkElement).DataContext, CredentialSiteViewModel).CredentialSettingsBySite

            Dim errors As New List(Of ValvivioValidationError)
            Dim stringErrors As New List(Of String)
            ' AndAlso short-circuits: when the assignment check fails, credSiteSettings.Validate
            ' is not run, so errors may stay empty and only stringErrors reach the message below.
            If credSiteSettings IsNot Nothing AndAlso
                ValidationHelper.IsValid(CredentialAssignment, stringErrors) AndAlso
                credSiteSettings.Validate(errors) Then
                Dim selectSites As New ValvivioDialogWindow
                selectSites.WindowStartupLocation = WindowStartupLocation.CenterOwner
                ' The styles dictionary is loaded from the pack URI only on first use and reused
                ' on later clicks.
                If stylesDictionary.Source Is Nothing Then
                    stylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")
                End If
                ' The view model gets the source site and the source settings for the dialog to
                ' use; its selection and behaviour properties are read after the dialog closes.
                Dim selectSiteVM As New SiteSelectionViewModel(credSiteSettings.Site)
                selectSiteVM.CredSettingsBySite = credSiteSettings
                selectSites.DataContext = selectSiteVM
                selectSites.Title = ResourceTools.LocalizationExtension.GetResource("CopyCredentialSettingsToSites", Nothing).ToString
                selectSites.Style = DirectCast(stylesDictionary.Item("CopyCredentialSitesDialogStyle"), Style)

                HelpProvider.Help.SetKeyword(selectSites, "/Manage_Credential_Records/Create_a_Credential_Record.htm")

                'Sizing
                selectSites.Height = 540
                selectSites.Width = 700
                ' Manual sizing keeps the fixed 700 by 540 size instead of sizing the dialog to
                ' its content.
                selectSites.SizeToContent = System.Windows.SizeToContent.Manual

                'Modality
                selectSites.ShowDialog()

                ' ShowDialog blocks until the dialog closes, so the selection read below is final;
                ' a cancelled dialog starts no copy.
                If Not selectSiteVM.WasCancelled Then
                    Try
                        ' Any earlier worker loses its two handlers and is dropped, so each run
                        ' gets a new worker wired to the same DoWork and completed handlers.
                        If cloneSitesWorker IsNot Nothing Then
                            RemoveHandler cloneSitesWorker.DoWork, AddressOf cloneSiteSettingsDoWork
                            RemoveHandler cloneSitesWorker.RunWorkerCompleted, AddressOf cloneSiteSettingsCompleted
                            cloneSitesWorker = Nothing
                        End If
                        If cloneSitesWorker Is Nothing Then
                            cloneSitesWorker = New BackgroundWorker
                            cloneSitesWorker.WorkerSupportsCancellation = True
                            cloneSitesWorker.WorkerReportsProgress = True
                            AddHandler cloneSitesWorker.DoWork, AddressOf Me.cloneSiteSettingsDoWork
                            AddHandler cloneSitesWorker.RunWorkerCompleted, AddressOf Me.cloneSiteSettingsCompleted
                        End If
                        ' ToList takes a snapshot of the selected sites, so the worker's list does
                        ' not follow later changes to the dialog's collection.
                        sitesToCloneTo = selectSiteVM.SelectedSites.ToList()
                        groupPasteBehaviour = selectSiteVM.GroupCopyBehaviour
                        tempOptsPasteBehaviour = selectSiteVM.TempOptionsBehaviour
                        bestOptsPasteBehaviour = selectSiteVM.BESTOptionsBehaviour
                        'Start clone process
                        If piCtrl Is Nothing Then piCtrl = New ProgressInfoControl
                        ' The progress control is kept across runs but pointed at the new worker
                        ' each time.
                        piCtrl.Worker = cloneSitesWorker
                        piCtrl.InitialText = ResourceTools.LocalizationExtension.GetResource("CopyCredentialSettingsToSites", Nothing).ToString
                        ' A window left from an earlier run is closed before a new one is made.
                        ' The new window is not shown here but from DoWork through the dispatcher.
                        If progressWindow IsNot Nothing Then
                            progressWindow.Close()
                            progressWindow = Nothing
                        End If

                        progressWindow = New ValvivioDialogWindow
                        progressWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                        progressWindow.Title = ResourceTools.LocalizationExtension.GetResource("CopyCredentialSettingsToSites", Nothing).ToString
                        progressWindow.Content = piCtrl
                        progressWindow.Height = 100
                        progressWindow.Width = 700
                        progressWindow.SizeToContent = System.Windows.SizeToContent.Manual
                        ' Exceptions of the three caught types raised during this setup are shown
                        ' as plain message boxes; other exception types propagate.
                        cloneSitesWorker.RunWorkerAsync()
                    Catch aex As ArgumentException
                        MessageBox.Show(aex.Message)
                    Catch iox As InvalidOperationException
                        MessageBox.Show(iox.Message)
                    Catch vex As ValidationException
                        MessageBox.Show(vex.Message)
                    End Try
                End If
            Else
                ' Reached when validation failed or no settings were found; the two cases get
                ' different messages.
                If credSiteSettings IsNot Nothing Then
                    Dim addedError As New List(Of String)

                    'Revalidate all the UI controls -- basically when we run our
                    'first validation all the validation messages on the UI
                    'get cleared out and the buttons get disabled
                    ValidationHelper.RevalidateBindings(Me, errors)

                    'Show a message box with all the validation errors so the user knows
                    'what to fix.
                    Dim msgBoxText As New StringBuilder

                    ' addedError is shared by both loops, so a text found in stringErrors and
                    ' again among errors is listed only once.
                    For Each errorMsg As String In stringErrors
                        If Not addedError.Contains(errorMsg) Then
                            msgBoxText.AppendLine(errorMsg)
                            addedError.Add(errorMsg)
                        End If
                    Next

                    For Each validationError In errors
                        Dim errorMsg As String
                        ' When the failing instance's text is blank, the localized name of the
                        ' first entry in PropertyNames becomes the prefix instead. This needs at
                        ' least one property name on the error.
                        If String.IsNullOrWhiteSpace(validationError.Instance.ToString) Then
                            errorMsg = String.Format("{0}: {1}", Utils.GetResource(validationError.PropertyNames(0)),
                                                     validationError.ErrorMessage)
                        Else
                            errorMsg = String.Format("{0}: {1}", validationError.Instance,
                                                     validationError.ErrorMessage)
                        End If
                        If Not addedError.Contains(errorMsg) Then
                            addedError.Add(errorMsg)
                            msgBoxText.AppendLine(errorMsg)
                        End If
                    Next
                    ' All collected messages appear in one error box, one per line, captioned with
                    ' the localized "Person" resource.
                    MessageBox.Show(msgBoxText.ToString, ResourceTools.LocalizationExtension.GetResource("Person", Nothing).ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                Else
                    MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("NoCredentialSettingsBySiteToCopy", Nothing).ToString, ResourceTools.LocalizationExtension.GetResource("Person", Nothing).ToString, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same worker setup and start as the branch in CopySettingsToSites_Click, taking the
    ''' selection from the given view model. credSiteSettings must already be set, since DoWork
    ''' reads it.
    ''' </summary>
    Private Sub beginCloneSites(selectSiteVM As SiteSelectionViewModel)
        Try
            If cloneSitesWorker IsNot Nothing Then
                RemoveHandler cloneSitesWorker.DoWork, AddressOf cloneSiteSettingsDoWork
                RemoveHandler cloneSitesWorker.RunWorkerCompleted, AddressOf cloneSiteSettingsCompleted
                cloneSitesWorker = Nothing
            End If
            If cloneSitesWorker Is Nothing Then
                cloneSitesWorker = New BackgroundWorker
                cloneSitesWorker.WorkerSupportsCancellation = True
                cloneSitesWorker.WorkerReportsProgress = True
                AddHandler cloneSitesWorker.DoWork, AddressOf Me.cloneSiteSettingsDoWork
                AddHandler cloneSitesWorker.RunWorkerCompleted, AddressOf Me.cloneSiteSettingsCompleted
            End If
            sitesToCloneTo = selectSiteVM.SelectedSites.ToList()
            groupPasteBehaviour = selectSiteVM.GroupCopyBehaviour
            tempOptsPasteBehaviour = selectSiteVM.TempOptionsBehaviour
            bestOptsPasteBehaviour = selectSiteVM.BESTOptionsBehaviour
            'Start clone process
            If piCtrl Is Nothing Then piCtrl = New ProgressInfoControl
            piCtrl.Worker = cloneSitesWorker
            piCtrl.InitialText = ResourceTools.LocalizationExtension.GetResource("CopyCredentialSettingsToSites", Nothing).ToString
            If progressWindow IsNot Nothing Then
                progressWindow.Close()
                progressWindow = Nothing
            End If

            progressWindow = New ValvivioDialogWindow
            progressWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
            progressWindow.Title = ResourceTools.LocalizationExtension.GetResource("CopyCredentialSettingsToSites", Nothing).ToString
            progressWindow.Content = piCtrl
            progressWindow.Height = 100
            progressWindow.Width = 700
            progressWindow.SizeToContent = System.Windows.SizeToContent.Manual
            cloneSitesWorker.RunWorkerAsync()
        Catch aex As ArgumentException
            MessageBox.Show(aex.Message)
        Catch iox As InvalidOperationException
            MessageBox.Show(iox.Message)
        Catch vex As ValidationException
            MessageBox.Show(vex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. Dispatcher.Invoke runs the listener removal and window showing on
    ''' the UI thread and waits for them, so person property-change listeners are off before the
    ''' clone changes the data.
    ''' </summary>
    Private Sub cloneSiteSettingsDoWork(sender As Object, e As System.ComponentModel.DoWorkEventArgs)
        Dispatcher.Invoke(
            Sub()
                For Each sVM As PersonSiteViewModel In _personsiteVMs
                    sVM.RemovePersonPropertyChangedListeners()
                Next
                If progressWindow IsNot Nothing Then
                    ' This inner Invoke is made from the UI thread at Send priority, so it runs at
                    ' once rather than being queued.
                    Dispatcher.Invoke(Sub() progressWindow.Show(), System.Windows.Threading.DispatcherPriority.Send)
                End If
            End Sub)
        ' Invoking an empty action at Background priority blocks until the UI thread has processed
        ' queued work of higher priority, such as rendering the just-shown progress window.
        Application.Current.Dispatcher.Invoke(Sub()
                                              End Sub, Windows.Threading.DispatcherPriority.Background)

        ' The worker itself is passed to the clone call. The returned value becomes e.Result,
        ' which the completed handler uses only when it is a List(Of CredentialSettingsBySite).
        Dim selectedSettingsBySite = credSiteSettings.Credential.CloneSettingsToSites(sitesToCloneTo, credSiteSettings, groupPasteBehaviour, tempOptsPasteBehaviour, bestOptsPasteBehaviour, cloneSitesWorker)
        Dim firstSettingsBySite As CredentialSettingsBySite = selectedSettingsBySite.FirstOrDefault
        e.Result = selectedSettingsBySite

        Application.Current.Dispatcher.Invoke(Sub()
                                              End Sub, Windows.Threading.DispatcherPriority.Background)
    End Sub

    ''' <summary>
    ''' The credential site view models by their site's ID, read from the shared list, so the
    ''' settings copied to a site reach that site's view model.
    ''' </summary>
    Private ReadOnly Property _credentialSiteVMsBySiteID As Dictionary(Of Guid, CredentialSiteViewModel)
        Get
            ' A new dictionary is built on every read; ToDictionary throws if two view models
            ' share a site ID.
            Return _credentialsiteVMs.ToDictionary(Function(vm) vm.Site.ID)
        End Get
    End Property

    Private Sub cloneSiteSettingsCompleted(sender As Object, e As System.ComponentModel.RunWorkerCompletedEventArgs)

        Try
            ' Result is read only for a run that neither failed nor was cancelled, since reading
            ' e.Result after an error throws. Otherwise newSettings is Nothing.
            Dim newSettings = If(e.Error Is Nothing AndAlso Not e.Cancelled, e.Result, Nothing)
            ' The finished worker is unhooked so it no longer calls into this page.
            Dim bw As BackgroundWorker = TryCast(sender, BackgroundWorker)
            If bw IsNot Nothing Then
                RemoveHandler bw.DoWork, AddressOf cloneSiteSettingsDoWork
                RemoveHandler bw.RunWorkerCompleted, AddressOf cloneSiteSettingsCompleted
                bw = Nothing
            End If

            If progressWindow IsNot Nothing Then
                Dispatcher.Invoke(Sub()
                                      piCtrl.InitialText = "Refreshing the user interface"
                                  End Sub)
            End If
            Dispatcher.Invoke(Sub()

                                  ' Listeners removed in DoWork are re-attached, and each person
                                  ' site view model raises its enrolled-sites change so dependent
                                  ' bindings refresh.
                                  For Each sVM As PersonSiteViewModel In _personsiteVMs
                                      sVM.AddPersonPropertyChangedListeners()
                                      sVM.RaiseEnrolledSitesChanged()
                                  Next
                              End Sub, Windows.Threading.DispatcherPriority.Background)
            If credSiteSettings IsNot Nothing AndAlso credSiteSettings.Credential IsNot Nothing Then
                ' With a list result, only the returned sites are updated. After a failure, a
                ' cancel or a result of another type, every setting already on the credential is
                ' pushed back to its site view model.
                If newSettings IsNot Nothing AndAlso TypeOf newSettings Is List(Of CredentialSettingsBySite) Then
                    For Each setting In newSettings
                        ' Every returned site must have an entry in _credentialSiteVMsBySiteID, keyed by
                        ' the site ID, or the indexer throws.
                        Dispatcher.Invoke(Sub() _credentialSiteVMsBySiteID(setting.Site.ID).CredentialSettingsBySite = setting)
                    Next
                Else
                    For Each setting In credSiteSettings.Credential.SettingsBySite
                        Dispatcher.Invoke(Sub() _credentialSiteVMsBySiteID(setting.Site.ID).CredentialSettingsBySite = setting)
                    Next

                End If
            End If

            ' piCtrl is cleared so the next run creates a new control. progressWindow keeps its
            ' reference, which the next run's setup closes and replaces.
            Dispatcher.Invoke(Sub()
                                  If piCtrl IsNot Nothing Then
                                      piCtrl = Nothing
                                  End If
                                  If progressWindow IsNot Nothing Then
                                      progressWindow.Close()
                                  End If
                              End Sub, Windows.Threading.DispatcherPriority.Background)
            ' A clone error is shown only after the UI has been restored; exceptions thrown inside
            ' this handler itself are caught and not shown.
            If e.Error IsNot Nothing Then
                MessageBox.Show(e.Error.Message)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Forces each menu item's IsEnabled binding to re-read its source when the menu opens, so
    ''' enabled states match the current data. Items without an IsEnabled binding are skipped.
    ''' </summary>
    Private Sub CopyCredentialSettingsToSitesMenu_Opened(sender As Object, e As RoutedEventArgs)
        Dim menu As ContextMenu = sender
        Dim menuItems As IEnumerable(Of MenuItem) = menu.ChildrenOfType(Of MenuItem)()
        '
        ' Update the Can Execute state of the context menu's menu items
        '
        For Each menuItem As MenuItem In menuItems
            Dim be = menuItem.GetBindingExpression(MenuItem.IsEnabledProperty)
            If be IsNot Nothing Then
                be.UpdateTarget()
            End If
        Next
    End Sub
#End Region

End Class
