' Shows a WPF page for applying one bulk action to credentials picked from a filtered grid:
' activate, deactivate, delete, add or remove group access, edit or clear temporary options, and
' add or remove lockdown access. The shared CredentialSearchCriteria resource drives the grid.
' Each change to it restarts a 400 ms timer, and when the timer fires SearchCredentials runs on
' the UI thread and rebuilds the grid from the returned DataTable. The chosen action decides which
' input panels are visible. UpdateButton_Click gathers the selected credential IDs and runs them
' through permission and input checks, action-specific pre-checks and a confirmation prompt before
' calling the matching CredentialList or bulk-settings method. Afterwards the search reruns and
' the group and site selections are reset.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Threading
Imports Valvivio.Enums
Imports Valvivio.ResourceTools.LocalizationExtension
Imports Telerik.Windows.Controls

Public Class BulkUpdateCredentialsPage
    Implements INotifyPropertyChanged
#Region "Private Fields"
    ''' <summary>
    ''' While True, filter changes and SearchCredentials are ignored, so resetting the filters on
    ''' load does not start a search for every criterion it clears.
    ''' </summary>
    Private IsLoading As Boolean
    ''' <summary>
    ''' Debounce timer for filter changes. It exists only between the first change in a burst and
    ''' its firing, and is Nothing at all other times.
    ''' </summary>
    Protected WithEvents WaitTimer As Timers.Timer
    ''' <summary>
    ''' Guards creation and disposal of WaitTimer, because Elapsed runs on a thread-pool thread
    ''' while FilterPropertyChanged runs on the UI thread.
    ''' </summary>
    Private ReadOnly WaitTimerLock As New Object
    ''' <summary>
    ''' Row count of the search made on load with cleared filters. It serves as the total in the
    ''' "Displaying x / total" label.
    ''' </summary>
    Property CredentialsNo As Long
    Private SearchedCredentials As DataTable
    ''' <summary>
    ''' Groups whose checkboxes are currently checked for the selected site.
    ''' GroupActiveCheckBox_Checked and GroupActiveCheckBox_Unchecked keep it in sync, and
    ''' ClearGroups empties it.
    ''' </summary>
    Private ReadOnly GroupCollection As New ObjectModel.ObservableCollection(Of Group)
    Private LogFile As String
    Private LogWriter As StreamWriter

#Region "Constructors"
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim f = TryCast(FindResource("SearchCriteria"), CredentialSearchCriteria)
        ' If the SearchCriteria resource is absent or of another type, no handler is attached and
        ' filter edits never trigger a search.
        If f Is Nothing Then Return
        AddHandler f.PropertyChanged, AddressOf FilterPropertyChanged
    End Sub

    Private Sub BulkUpdateCredentialsPage_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Turns the loading guard on only around ClearFilters, so that resetting the criteria
        ' raises no searches. It is turned off before the explicit SearchCredentials call below,
        ' which would otherwise exit at once.
        IsLoading = True
        ClearFilters()
        IsLoading = False
        ActionComboBox.SelectedIndex = 0
        ClearGroups()
        ' Index 0 raises SitesComboBox_SelectionChanged for the first site, which fills Groups
        ' with that site's active groups. Setting -1 then leaves no site selected, and the handler
        ' ignores the Nothing item, so Groups keeps the first site's list.
        SitesComboBox.SelectedIndex = 0
        SitesComboBox.SelectedIndex = -1
        ClearTemporaryOptionsSiteGridView.UnselectAll()
        EditTemporaryOptionsSiteGridView.UnselectAll()

        ' Refreshing the view re-runs PersonType_Filter so it uses the current principal's roles.
        Dim Cvs As CollectionViewSource = sender.FindResource("FilteredPersonTypeCVS")
        Cvs.View.Refresh()

        SearchCredentials()

        ' Taken after the unfiltered search, so later filtered counts are shown against this
        ' total. If the search failed or returned nothing, the total is 0.
        CredentialsNo = If(SearchedCredentials Is Nothing, 0, SearchedCredentials.Rows.Count)

        ' Overwrites the label SearchCredentials just set, because that call ran while
        ' CredentialsNo still held its previous value.
        DisplayCount.Content = String.Format("{0} {1} / {2} {3}", GetResource("Displaying"),
                                              CredentialsNo, CredentialsNo, GetResource("CredentialsL"))

        ActionComboBox.Focus()
    End Sub

#End Region

#End Region

#Region "Public Properties"

#End Region

#Region "Event Handlers"
    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    ''' <summary>
    ''' Debounces criteria changes. The first change creates a one-shot 400 ms timer, and each later
    ''' change before it fires stops and restarts it. For example, edits at 0, 300 and 600 ms give a
    ''' single search at about 1000 ms.
    ''' </summary>
    Private Sub FilterPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If IsLoading Then Exit Sub
        SyncLock WaitTimerLock
        If WaitTimer Is Nothing Then
            WaitTimer = New Timers.Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            With WaitTimer
                .BeginInit()
                ' AutoReset False makes the timer fire once. WaitTimerElapsed then disposes it, so
                ' the next change starts a fresh timer.
                .AutoReset = False
                .Enabled = True
                .EndInit()
            End With
        Else
            ' Stop followed by Start resets the countdown to the full 400 ms.
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread. It tears the timer down under the lock so a concurrent
    ''' FilterPropertyChanged either restarts the old timer before disposal or creates a new one
    ''' after it.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As Timers.ElapsedEventArgs)
        SyncLock WaitTimerLock
            If WaitTimer IsNot Nothing Then
                WaitTimer.Stop()
                RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
                WaitTimer.Close()
                WaitTimer.Dispose()
                WaitTimer = Nothing
            End If
        End SyncLock
        ' The search touches WPF controls, so it is queued onto the page's Dispatcher rather than
        ' run on the timer thread.
        Dispatcher.BeginInvoke(Sub() SearchCredentials())
    End Sub

    Private Sub SearchCredentials()
        If IsLoading Then Exit Sub
        If CredentialsGridView Is Nothing Then Exit Sub

        ' The grid is detached and deselected before the search. If the search throws, or the
        ' criteria resource is missing, the grid therefore stays empty instead of showing stale
        ' rows.
        CredentialsGridView.ItemsSource = Nothing
        CredentialsGridView.UnselectAll()
        Dim f = TryCast(FindResource("SearchCriteria"), CredentialSearchCriteria)
        If f Is Nothing Then Exit Sub

        ' Every search is forced to return owner details and exclude deleted credentials, whatever
        ' the bound criteria held.
        f.ReturnType = CredentialSearchCriteria.CredentialReturnType.CredentialAndOwnerInfo
        f.DeleteState = DeleteState.NotDeleted
        ' Index 0 clears the site list so every site is searched. Index 1 also clears it and sets
        ' NoSite for credentials without a site. Any higher index keeps the SiteIDs already placed
        ' in the criteria, with NoSite False.
        If SiteFilterComboBox.SelectedIndex <= 1 Then
            f.SiteIDs.Clear()
        End If
        If SiteFilterComboBox.SelectedIndex = 1 Then
            f.NoSite = True
        Else
            f.NoSite = False
        End If


        Try

            'execute search and assign results to itemsource of datagrid
            SearchedCredentials = f.Search

            ' The displayed count comes from the DataTable rows. CredentialsNo is the total from
            ' the initial load, for example "Displaying 12 / 340".
            DisplayCount.Content = String.Format("{0} {1} / {2} {3}", GetResource("Displaying"),
                                              SearchedCredentials.Rows.Count, CredentialsNo, GetResource("CredentialsL"))
            ' Each DataRow is wrapped in a CredentialVM. UpdateButton_Click reads the
            ' CredentialID, OwnerID, OwnerName and CardNumber values from these objects.
            Dim CredentialVMs = New ObjectModel.ObservableCollection(Of CredentialVM)(From sc As DataRow In SearchedCredentials.Rows()
                                                                                       Select New CredentialVM(sc))
            CredentialsGridView.ItemsSource = CredentialVMs

        Catch ex As ValvivioDatabaseConnectionLostException
            ' Only a lost database connection is handled here. The grid stays cleared and any
            ' other exception propagates to the caller.
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End Try

    End Sub

    Private Sub ClearFilters()
        ' The site filter and the upload option are reset here directly, because they are not part
        ' of the criteria object. ClearSearchCriteria raises property changes, so outside loading
        ' this starts a debounced search.
        SiteFilterComboBox.SelectedIndex = 0
        AllCredentialsUpload.IsChecked = True
        Dim f = TryCast(FindResource("SearchCriteria"), CredentialSearchCriteria)
        If f Is Nothing Then Exit Sub
        f.ClearSearchCriteria()
    End Sub

    ''' <summary>
    ''' Users in the ViewVisitorsOnly role see only visitor person types. Without a
    ''' ValvivioPrincipal every type is accepted.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As FilterEventArgs)
        Dim principal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If principal IsNot Nothing Then
            If principal.IsInRole("ViewVisitorsOnly") Then
                ' DirectCast assumes the view holds only PersonType items. Any other item type
                ' throws instead of being filtered out.
                If Not DirectCast(e.Item, PersonType).IsVisitor Then
                    e.Accepted = False
                    Exit Sub
                End If
            End If
        End If
        e.Accepted = True
    End Sub

    Private Sub CardFormats_Filter(sender As Object, e As FilterEventArgs)
        ' A card format is hidden only when it has a real format type, a real credential type, and
        ' that type is not PINChangeCount. A format with FormatType None, or with credential type
        ' None or PINChangeCount, stays visible.
        If DirectCast(e.Item, CardFormat).FormatType <> CardFormatTypes.None AndAlso DirectCast(e.Item, CardFormat).ValvivioCredentialType <> CredentialType.None _
            AndAlso Not DirectCast(e.Item, CardFormat).ValvivioCredentialType = CredentialType.PINChangeCount Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

#Region "Action Controls"
    Private Sub ActionComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ActionComboBox.SelectionChanged
        ' Every action panel is hidden first, so switching actions never leaves the previous
        ' action's inputs visible.
        GroupAccessPanel.Visibility = Visibility.Collapsed
        EditTemporaryOptionsGrid.Visibility = Visibility.Collapsed
        ClearTemporaryOptionsSiteGridView.Visibility = Visibility.Collapsed
        FullUploadStackPanel.Visibility = Visibility.Collapsed
        UpdateButton.Visibility = Visibility.Collapsed
        ClearButton.Visibility = Visibility.Collapsed
        ' The item at index 0, or no selection, leaves every panel and the Update button hidden.
        If ActionComboBox.SelectedIndex <= 0 Then Exit Sub

        ' Group checkboxes and site selections are reset on each action change, so inputs chosen
        ' for one action are not carried into another.
        ClearGroups()
        ClearTemporaryOptionsSiteGridView.UnselectAll()
        EditTemporaryOptionsSiteGridView.UnselectAll()
        FullUploadStackPanel.Visibility = Visibility.Visible
        UpdateButton.Visibility = Visibility.Visible

        ' Activate, Deactivate, Delete and the lockdown actions need no extra inputs, so only the
        ' upload options and the Update button are shown for them.
        Select Case DirectCast(ActionComboBox.SelectedItem, BulkUpdateCredentialsAction)
            Case BulkUpdateCredentialsAction.AddGroupAccess, BulkUpdateCredentialsAction.RemoveGroupAccess
                GroupAccessPanel.Visibility = Visibility.Visible
                ClearButton.Visibility = Visibility.Visible

            Case BulkUpdateCredentialsAction.EditTemporaryOptions
                EditTemporaryOptionsGrid.Visibility = Visibility.Visible
                ClearButton.Visibility = Visibility.Visible

            Case BulkUpdateCredentialsAction.ClearTemporaryOptions
                ClearTemporaryOptionsSiteGridView.Visibility = Visibility.Visible
                ClearButton.Visibility = Visibility.Visible
        End Select
    End Sub

    Private Sub UpdateButton_Click(sender As Object, e As RoutedEventArgs) Handles UpdateButton.Click
        Dim SelectedCredentials As New List(Of Guid)
        Using New WaitCursor
            ' IDs are captured once, before any dialog, so every later step works on the same
            ' selection even if the grid changes.
            For Each f As CredentialVM In CredentialsGridView.SelectedItems.Cast(Of Object).ToList
                SelectedCredentials.Add(f.CredentialID)
            Next
        End Using


        If SelectedCredentials.Count = 0 Then
            DisplayErrorMessage(GetResource("PleaseSelectCredential"), Me.Title)
            Exit Sub
        End If

        Dim Action As BulkUpdateCredentialsAction = DirectCast(ActionComboBox.SelectedItem, BulkUpdateCredentialsAction)
        ' NoPermissionsOrSelections shows its own message when it returns True.
        If NoPermissionsOrSelections(Action) Then Exit Sub

        ' No is the default button, so pressing Enter on the prompt cancels the update.
        Dim answer As MessageBoxResult = MessageBox.Show(GetResource("BulkUpdateQuestion"), Me.Title, MessageBoxButton.YesNo,
                                                        MessageBoxImage.Exclamation, MessageBoxResult.No)
        If answer = MessageBoxResult.No Then Exit Sub

        Dim Success As Boolean = False
        ' Full upload applies unless the SelectedCredentialsUpload option is checked.
        Dim credentialsFullUpload As Boolean = True 'Default to full upload
        If SelectedCredentialsUpload.IsChecked Then
            credentialsFullUpload = False
        End If

        Try
            Using New WaitCursor
                Select Case Action
                    Case BulkUpdateCredentialsAction.Activate
                        Success = SetIsActive(True, SelectedCredentials, credentialsFullUpload)

                    Case BulkUpdateCredentialsAction.Deactivate
                        Success = SetIsActive(False, SelectedCredentials, credentialsFullUpload)

                    Case BulkUpdateCredentialsAction.Delete
                        Dim NotSeenList As New StringBuilder
                        ' Holds the text InSiteNotSeenByUser returns for the selected credentials.
                        ' Deletion goes ahead only when that text is empty or whitespace.
                        NotSeenList.Append(CredentialList.InSiteNotSeenByUser(SelectedCredentials))
                        If String.IsNullOrWhiteSpace(NotSeenList.ToString) Then
                            Success = SetDeleted(SelectedCredentials, credentialsFullUpload)
                            ' The grid is refreshed here and again after the success message
                            ' below, so a successful delete searches twice.
                            SearchCredentials()

                        Else
                            ' The log lives under the common application data folder with the
                            ' current date in its name. FileMode.Create truncates an existing
                            ' file, so a second blocked delete on the same day replaces the
                            ' earlier log.
                            LogFile = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                       String.Format("Valvivio\Aurora\Bulk Delete Error Log {0:dd-MMM-yyyy}.txt", DateTime.Today))
                            LogWriter = New StreamWriter(IO.File.Open(LogFile, FileMode.Create))
                            LogWriter.WriteLine(String.Format("{0}{1}", GetResource("CredentialsInSiteNotSeen"), Environment.NewLine))
                            LogWriter.WriteLine(NotSeenList)
                            LogWriter.Close()
                            DisplayErrorMessage(Utils.GetResource("PleaseCheckBulkDeleteLogFile"), Me.Title)
                            ' Opens the log with the shell's default handler for .txt files. Exit
                            ' Sub then returns without a result message and without resetting
                            ' group or site selections.
                            Process.Start(LogFile)
                            Exit Sub
                        End If

                    Case BulkUpdateCredentialsAction.AddGroupAccess
                        Dim Site = TryCast(SitesComboBox.SelectedItem, Site)
                        If Site Is Nothing Then
                            Success = False
                            Exit Sub
                        End If

                        ' The PIN check applies only when at least one checked group is an ePlex
                        ' group.
                        If GroupCollection.FirstOrDefault(Function(g) g.IsEPlex) IsNot Nothing Then
                            Dim EPlexPeopleNoPin As List(Of Guid) = CredentialList.EPlexPeopleCredentialsNoPINs(SelectedCredentials)
                            If EPlexPeopleNoPin.Count > 0 Then
                                Dim EPlexPeople As String = String.Empty
                                For Each person As Guid In EPlexPeopleNoPin
                                    ' Each owner lacking a PIN is matched against the selected
                                    ' rows by OwnerID. An owner with several selected credentials
                                    ' is listed once per credential.
                                    For Each p As CredentialVM In CredentialsGridView.SelectedItems.Cast(Of Object).ToList
                                        If Equals(p.OwnerID, person) Then
                                            EPlexPeople &= String.Format("{0}:  {1}{2}", p.OwnerName, p.CardNumber, Environment.NewLine)
                                        End If
                                    Next
                                Next
                                DisplayErrorMessage(String.Format("{0}{1}{1}{2}", GetResource("PeopleRequirePINEPlexAccess"),
                                                                    Environment.NewLine, EPlexPeople), Me.Title)
                                Exit Sub
                            End If
                        End If

                        ' Asks whether adding these groups for the selected credentials would push
                        ' any lock past its credential limit. Each returned string is listed on
                        ' its own line in the error.
                        Dim DoorsOverMax As List(Of String) = CredentialGroupsUpdateSetting.CheckIfLocksWillGoOver(Site.ID,
                                                                                                    GroupCollection.Select(Function(g) g.ID).ToList,
                                                                                                    SelectedCredentials)
                        If DoorsOverMax.Count > 0 Then
                            Dim DoorsOverMaxList As String = String.Empty
                            For Each dt As String In DoorsOverMax
                                DoorsOverMaxList &= String.Format("{0}{1}", dt, Environment.NewLine)
                            Next
                            DisplayErrorMessage(String.Format("{0}{1}{1}{2}", GetResource("DoorsOverMaxCredential"),
                                                              Environment.NewLine, DoorsOverMaxList), Me.Title)
                            Exit Sub
                        End If

                        ' When duplicate PINs are disabled, each selected credential is checked
                        ' against the chosen site. One match lists that owner and card and blocks
                        ' the whole update.
                        If Not ApplicationSettings.AppSettings.DuplicatePINSEnabled Then
                            Dim DupPins As String = String.Empty
                            For Each person As CredentialVM In CredentialsGridView.SelectedItems.Cast(Of Object).ToList
                                If Credential.PINExists(person.CredentialID, Site.ID) Then
                                    DupPins &= String.Format("{0}:  {1}{2}", person.OwnerName, person.CardNumber, Environment.NewLine)
                                End If
                            Next
                            If DupPins.Length > 0 Then
                                DisplayErrorMessage(String.Format("{0}{1}{1}{2}", GetResource("PeopleDupPIN"),
                                                                    Environment.NewLine, DupPins), Me.Title)
                                ' Returning from inside the Try skips the reset at the end, so the
                                ' checked groups and the site stay selected after any blocking
                                ' pre-check.
                                Exit Sub
                            End If
                        End If

                        Success = UpdateGroups(True, SelectedCredentials, credentialsFullUpload)

                    Case BulkUpdateCredentialsAction.RemoveGroupAccess
                        Success = UpdateGroups(False, SelectedCredentials, credentialsFullUpload)

                    Case BulkUpdateCredentialsAction.EditTemporaryOptions
                        Success = EditTemporaryOptions(SelectedCredentials, credentialsFullUpload)
                    Case BulkUpdateCredentialsAction.ClearTemporaryOptions
                        Success = ClearTemporaryOptions(SelectedCredentials, credentialsFullUpload)
                    Case BulkUpdateCredentialsAction.AddLockdownAccess
                        Success = SetLockdownAccess(True, SelectedCredentials, credentialsFullUpload)
                    Case BulkUpdateCredentialsAction.RemoveLockdownAccess
                        Success = SetLockdownAccess(False, SelectedCredentials, credentialsFullUpload)
                End Select

            End Using


            ' Reached after every action except a blocked delete and the early exits above. A
            ' False result from any bulk call shows the failure message and leaves the grid
            ' unrefreshed.
            If Success Then
                DisplayInfoMessage(GetResource("BulkUpdateFinished"), Me.Title)
                SearchCredentials()
            Else
                DisplayInfoMessage(GetResource("BulkUpdateFailed"), Me.Title)
            End If

        Catch ex As Exception
            DisplayExceptionMessageLogError("Bulk Update Error", GetResource("BulkUpdateError"),
                                            Me.Title, ex)
        End Try
        ' Clears the group, edit-site and clear-site selections after each completed attempt,
        ' whether it succeeded or failed.
        ClearGroups()
        ClearTemporaryOptionsSiteGridView.UnselectAll()
        EditTemporaryOptionsSiteGridView.UnselectAll()
    End Sub

    ''' <summary>
    ''' Returns True when the action must not run, after showing the matching message. Delete needs
    ''' the Delete-Credentials role, and every other action needs Edit-Credentials plus its
    ''' action-specific inputs.
    ''' </summary>
    Private Function NoPermissionsOrSelections(action As BulkUpdateCredentialsAction) As Boolean
        'If the user does not have permission or a required selection is missing, return true
        If action = BulkUpdateCredentialsAction.Delete Then
            If Not Thread.CurrentPrincipal.IsInRole("Delete-Credentials") Then
                DisplayErrorMessage(String.Format(GetResource("NoPermission"), GetResource("DeleteCredentials")), Me.Title)
                Return True
            End If
        Else
            If Not Thread.CurrentPrincipal.IsInRole("Edit-Credentials") Then
                DisplayErrorMessage(String.Format(GetResource("NoPermission"), GetResource("EditCredentials")), Me.Title)
                Return True
            End If
            Select Case action
                Case BulkUpdateCredentialsAction.AddGroupAccess, BulkUpdateCredentialsAction.RemoveGroupAccess
                    'groups will be updated
                    Dim Site = TryCast(SitesComboBox.SelectedItem, Site)
                    If Site Is Nothing Then
                        DisplayErrorMessage(GetResource("PleaseSelectSite"), Me.Title)
                        Return True
                    End If
                    'Check a group is selected
                    If GroupCollection.Count = 0 Then
                        DisplayErrorMessage(GetResource("PleaseSelectGroup"), Me.Title)
                        Return True
                    End If
                Case BulkUpdateCredentialsAction.EditTemporaryOptions
                    If EditTemporaryOptionsSiteGridView.SelectedItems.Count = 0 Then
                        MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Me.Title, MessageBoxButton.OK,
                                        MessageBoxImage.Error)
                        Return True
                    End If

                    ' The parsed values are used only for validation here. EditTemporaryOptions
                    ' parses the same controls again without error handling, relying on these
                    ' checks having passed.
                    Dim useValidFrom As DateTime? = Nothing
                    Dim useValidTo As DateTime? = Nothing
                    Dim useLimitedUses As Integer? = Nothing
                    If Not IsNothing(UpdateValidFrom.SelectedDate) Then
                        Try
                            useValidFrom = Convert.ToDateTime(UpdateValidFrom.SelectedValue)
                        Catch ex As Exception
                            DisplayErrorMessage(Utils.GetResource("DataTypeDate"), Me.Title)
                            Return True
                        End Try
                    End If

                    If Not IsNothing(UpdateValidTo.SelectedDate) Then
                        Try
                            useValidTo = Convert.ToDateTime(UpdateValidTo.SelectedValue)

                        Catch ex As Exception
                            DisplayErrorMessage(Utils.GetResource("DataTypeDate"), Me.Title)
                            Return True
                        End Try
                    End If

                    ' Dates must be given in pairs. A lone ValidFrom reports the missing ValidTo,
                    ' and a lone ValidTo reports the missing ValidFrom.
                    If (useValidFrom Is Nothing And Not useValidTo Is Nothing) Or (Not useValidFrom Is Nothing And useValidTo Is Nothing) Then
                        If useValidFrom Is Nothing Then
                            DisplayErrorMessage(String.Format("{0}: {1}", Utils.GetResource("PleaseProvideDate"), Utils.GetResource("ValidFrom")), Me.Title)
                        Else
                            DisplayErrorMessage(String.Format("{0}: {1}", Utils.GetResource("PleaseProvideDate"), Utils.GetResource("ValidTo")), Me.Title)
                        End If
                        Return True
                    End If

                    If (Not useValidFrom Is Nothing And Not useValidTo Is Nothing) Then
                        ' Equal dates are rejected too, so ValidFrom must be strictly earlier than
                        ' ValidTo.
                        If useValidFrom >= useValidTo Then
                            DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Me.Title)
                            Return True
                        End If
                    End If

                    If Not String.IsNullOrWhiteSpace(UpdateLimitedUses.Text) Then
                        'the number given for limited uses must be numeric and between 0 and 250
                        If IsNumeric(UpdateLimitedUses.Text.Trim) Then
                            ' The range check uses CDbl, so decimals inside 0 to 250 pass. CInt
                            ' then uses banker's rounding, so "12.6" becomes 13 and "2.5" becomes
                            ' 2, while "250.4" passes and becomes 250.
                            If CDbl(UpdateLimitedUses.Text.Trim) >= 0 And CDbl(UpdateLimitedUses.Text.Trim) <= 250 Then
                                useLimitedUses = CInt(UpdateLimitedUses.Text.Trim)
                            Else
                                DisplayErrorMessage(Utils.GetResource("RangeLimitedUses"), Me.Title)
                                Return True
                            End If
                        Else
                            DisplayErrorMessage(Utils.GetResource("RangeLimitedUses"), Me.Title)
                            Return True
                        End If
                    End If
                    ' At least one temporary setting is required. Dates alone, limited uses alone,
                    ' or both are all accepted.
                    If useValidFrom Is Nothing And useValidTo Is Nothing And useLimitedUses Is Nothing Then
                        DisplayErrorMessage(Utils.GetResource("PleaseSelectTemporarySettings"), Me.Title)
                        Return True
                    End If
                Case BulkUpdateCredentialsAction.ClearTemporaryOptions
                    If ClearTemporaryOptionsSiteGridView.SelectedItems.Count = 0 Then
                        MessageBox.Show(Utils.GetResource("PleaseSelectSite"), Me.Title, MessageBoxButton.OK,
                                        MessageBoxImage.Error)
                        Return True
                    End If
                Case Else
                    'No other fields need to be checked before the call is made
            End Select
        End If
        Return False
    End Function

    ''' <summary>
    ''' Resets only the inputs of the current action. Site, action and credential selections are
    ''' left as they are.
    ''' </summary>
    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        Dim action As BulkUpdateCredentialsAction = DirectCast(ActionComboBox.SelectedItem, BulkUpdatePeopleAction)
        Select Case action
            Case BulkUpdateCredentialsAction.AddGroupAccess, BulkUpdateCredentialsAction.RemoveGroupAccess
                ClearGroups()
            Case BulkUpdateCredentialsAction.EditTemporaryOptions
                EditTemporaryOptionsSiteGridView.UnselectAll()
                UpdateValidFrom.SelectedValue = Nothing
                UpdateValidTo.SelectedValue = Nothing
                UpdateLimitedUses.Clear()
            Case BulkUpdateCredentialsAction.ClearTemporaryOptions
                ClearTemporaryOptionsSiteGridView.UnselectAll()
        End Select
    End Sub

    ''' <summary>
    ''' Deletion goes through its own CredentialList call rather than the settings-based BulkUpdate
    ''' used by the other actions.
    ''' </summary>
    Private Function SetDeleted(credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Return CredentialList.BulkDelete(credentialIDs, credentialsFullUpload)
    End Function

    ''' <summary>
    ''' SetIsActive and SetLockdownAccess build a single named setting for all the given credentials
    ''' and pass it to CredentialList.BulkUpdate. Its Boolean becomes the action's success flag.
    ''' </summary>
    Private Function SetIsActive(isActiveValue As Boolean, credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Dim credentialBulkUpdateSettings = New CredentialBulkUpdateSettings(credentialIDs, credentialsFullUpload)
        credentialBulkUpdateSettings.UpdateSettings.Add(New CredentialUpdateSetting("IsActive", isActiveValue))
        Return CredentialList.BulkUpdate(credentialBulkUpdateSettings)
    End Function

    Private Function SetLockdownAccess(giveLockdownAccess As Boolean, credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Dim credentialBulkUpdateSettings = New CredentialBulkUpdateSettings(credentialIDs, credentialsFullUpload)
        credentialBulkUpdateSettings.UpdateSettings.Add(New CredentialUpdateSetting("LockdownAccess", giveLockdownAccess))
        Return CredentialList.BulkUpdate(credentialBulkUpdateSettings)
    End Function

    ''' <summary>
    ''' Sends the IDs of every checked group for the selected site, adding or removing them
    ''' according to addGroup. Without a site it returns False without calling the backend.
    ''' </summary>
    Private Function UpdateGroups(addGroup As Boolean, credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Dim Site = TryCast(SitesComboBox.SelectedItem, Site)
        If Site Is Nothing Then Return False
        Dim credentialBulkUpdateSettings = New CredentialBulkUpdateSettings(credentialIDs, credentialsFullUpload)
        Dim credentialGroupsUpdateSetting = New CredentialGroupsUpdateSetting(Site, GroupCollection.Select(Function(g) g.ID).ToList, addGroup)
        credentialBulkUpdateSettings.UpdateSettings.Add(credentialGroupsUpdateSetting)
        Return CredentialList.BulkUpdate(credentialBulkUpdateSettings)
    End Function

    Private Function EditTemporaryOptions(credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Dim sites As New List(Of Guid)
        For Each s As Site In EditTemporaryOptionsSiteGridView.SelectedItems
            sites.Add(s.ID)
        Next
        ' Edit and Clear temporary options both return False with no backend call when no site row
        ' is selected.
        If sites.Count = 0 Then Return False
        Dim useValidFrom As DateTime? = Nothing
        Dim useValidTo As DateTime? = Nothing
        Dim useLimitedUses As Integer? = Nothing
        If Not IsNothing(UpdateValidFrom.SelectedDate) Then
            useValidFrom = Convert.ToDateTime(UpdateValidFrom.SelectedValue)
        End If

        If Not IsNothing(UpdateValidTo.SelectedDate) Then
            useValidTo = Convert.ToDateTime(UpdateValidTo.SelectedValue)
        End If

        If Not String.IsNullOrWhiteSpace(UpdateLimitedUses.Text) Then
            ' The text has already passed the 0–250 check in NoPermissionsOrSelections. CInt
            ' rounds any decimal the same way it did there.
            useLimitedUses = CInt(UpdateLimitedUses.Text.Trim)
        End If
        ' The Boolean argument is True here and False in ClearTemporaryOptions, which passes
        ' Nothing for all three values.
        Return CredentialList.BulkUpdateTemporaryOptions(sites, credentialIDs, True, credentialsFullUpload, useValidFrom,
                                                         useValidTo, useLimitedUses)
    End Function

    Private Function ClearTemporaryOptions(credentialIDs As List(Of Guid), credentialsFullUpload As Boolean) As Boolean
        Dim sites As New List(Of Guid)
        For Each s As Site In ClearTemporaryOptionsSiteGridView.SelectedItems
            sites.Add(s.ID)
        Next
        If sites.Count = 0 Then Return False
        Return CredentialList.BulkUpdateTemporaryOptions(sites, credentialIDs, False, credentialsFullUpload,
                                                         Nothing, Nothing, Nothing)
    End Function

    Private Sub ClearGroups()
        ' Only checkboxes currently present under Groups are unchecked, and each Unchecked event
        ' removes its group. Clearing the collection afterwards also drops any group whose
        ' checkbox was not found.
        For Each c As CheckBox In Groups.ChildrenOfType(Of CheckBox)()
            c.IsChecked = False
        Next
        GroupCollection.Clear()
    End Sub

#End Region

#Region "Site Groups"
    Private Sub SitesComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesComboBox.SelectionChanged
        ' Nothing is done while no action is selected.
        If ActionComboBox.SelectedIndex < 0 Then Exit Sub

        If sender.SelectedItem IsNot Nothing Then
            Dim selectedSite As Site = TryCast(sender.SelectedItem, Site)
            If selectedSite IsNot Nothing Then
                ' Checked groups belong to the previous site, so they are dropped before the new
                ' site's groups are shown.
                GroupCollection.Clear()
                ' Only active groups are offered. The query is deferred, so the Active filter is
                ' applied when the list enumerates it.
                Groups.ItemsSource = (From g In selectedSite.Groups
                                      Where g.Active = True)
            End If
        End If
    End Sub

    Private Sub GroupActiveCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        ' Each checkbox's DataContext is its Group, which ties checkbox state to GroupCollection
        ' membership.
        GroupCollection.Add(DirectCast(sender.DataContext, Group))
    End Sub

    Private Sub GroupActiveCheckBox_Unchecked(sender As Object, e As RoutedEventArgs)
        GroupCollection.Remove(DirectCast(sender.DataContext, Group))
    End Sub

#End Region

#Region "CVS source data set events"

    Private Sub EPlexFilteredGroupsCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim Group As Group = TryCast(e.Item, Group)
        ' Accepts only ePlex groups. A non-Group item is rejected rather than throwing.
        If Group IsNot Nothing AndAlso Group.IsEPlex Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub ActionValuesCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim value = e.Item
        ' Lockdown actions appear only with a Keycards licence. Every other action is always
        ' offered.
        If (value = BulkUpdateCredentialsAction.AddLockdownAccess _
            OrElse value = BulkUpdateCredentialsAction.RemoveLockdownAccess) Then
            If SoftwareRegistration.IsLicensedFor(LicenseType.Keycards) Then
                e.Accepted = True
            Else
                e.Accepted = False
            End If
        Else
            e.Accepted = True
        End If
    End Sub

    Private Sub CredentialsGridView_Filtered(sender As Object, e As Telerik.Windows.Controls.GridView.GridViewFilteredEventArgs) Handles CredentialsGridView.Filtered
        ' Uses the grid's post-filter item count, so column filters lower the first number while
        ' CredentialsNo stays the total.
        DisplayCount.Content = String.Format("{0} {1} / {2} {3}", GetResource("Displaying"),
                                          CredentialsGridView.Items.Count, CredentialsNo, GetResource("CredentialsL"))
    End Sub

#End Region

#End Region

#Region "Private Methods"
    Private Sub CredentialTypeComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles CredentialTypeComboBox.SelectionChanged
        ' SelectionChanged can fire while the XAML is still being loaded, before these elements
        ' are assigned, so the handler waits until both exist.
        If CardFormatLabel Is Nothing OrElse CardFormatComboBox Is Nothing Then Exit Sub
        Dim selectedType As CredentialType = CInt(CredentialTypeComboBox.SelectedItem)
        Select Case selectedType
            Case CredentialType.Card
                CardFormatLabel.Visibility = Windows.Visibility.Visible
                CardFormatComboBox.Visibility = Windows.Visibility.Visible
            Case Else
                ' Any type other than Card resets the card format to its first entry before hiding
                ' it, so a format chosen for cards does not remain set for other types.
                CardFormatComboBox.SelectedIndex = 0
                CardFormatLabel.Visibility = Windows.Visibility.Collapsed
                CardFormatComboBox.Visibility = Windows.Visibility.Collapsed
        End Select
    End Sub

#End Region

#Region "INotifyPropertyChanged Implementation"
    Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region
End Class
