Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Valvivio.ResourceTools


''' <summary>
''' Setup page for one site's holidays. Save, ConfirmExit and Refresh act on the SiteViewModel
''' held in DataContext.
''' </summary>
Public Class SiteHolidaySetup
  Implements INotifyPropertyChanged
  Implements IAuroraSetupControl

#Region "Events"

  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Private Members"

  Private _currentSiteHoliday As SiteHoliday
  Private _pageManager As New AuroraSetupPageManager() With {.Owner = Me}

#End Region

#Region "Delegates/Handlers"

  Private Sub SiteHolidaySetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    ' Connect the exit top-level navigation event
    AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

    ' Connect the culture changed event.
    AddHandler LocalizationExtension.CurrentCultureChanged, AddressOf CultureChanged

    ' Restore the displayed object if changes were discarded.
    HolidayListing.SelectedItem = Nothing
    HolidayDetails.DataContext = Nothing

    ' Update the binding targets for controls on each site holiday
    UpdatePermissionBindings()

    ' Set focus to the add holiday button
    AddHoliday.Focus()

  End Sub

  Private Sub SiteHolidaySetup_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
    RemoveHandler LocalizationExtension.CurrentCultureChanged, AddressOf CultureChanged
  End Sub

  Private Sub UpdatePermissionBindings()

    ' Update the listbox header button
    AddHoliday.GetBindingExpression(Button.VisibilityProperty).UpdateTarget()

    ' Update the edit content
    HolidayDetails.GetBindingExpression(IsEnabledProperty).UpdateTarget()

    ' Update instance level bindings
    Dim generator = HolidayListing.ItemContainerGenerator
    For i = 0 To HolidayListing.Items.Count - 1

      ' Containers exist only for realized items, and unrealized ones give Nothing and are
      ' skipped. They read the current permission values when they are generated.
      Dim item As ListBoxItem = TryCast(generator.ContainerFromIndex(i), ListBoxItem)
      If item IsNot Nothing Then

        Dim template = HolidayListing.ItemTemplate
        ' This assumes the ListBoxItem's first visual child is a Border wrapping the
        ' ContentPresenter. DirectCast throws if the item template changes shape.
        Dim itemBorder = DirectCast(VisualTreeHelper.GetChild(item, 0), Border)
        Dim presenter = DirectCast(itemBorder.Child, ContentPresenter)

        ' Update the delete button
        Dim deleteButton = TryCast(presenter.ContentTemplate.FindName("DeleteButton", presenter), Button)
        If deleteButton IsNot Nothing Then
          deleteButton.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        End If

        ' Update the listbox control content
        Dim panel = TryCast(presenter.ContentTemplate.FindName("HolidayStackPanel", presenter), StackPanel)
        If panel IsNot Nothing Then
          panel.GetBindingExpression(IsEnabledProperty).UpdateTarget()
        End If

      End If
    Next

  End Sub

  Private Sub HolidaySetup_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    Dim viewModel = TryCast(DataContext, SiteViewModel)
    If viewModel IsNot Nothing Then
      If viewModel.Site.Holidays IsNot Nothing Then
        AddHandler viewModel.Site.Holidays.CollectionChanged, AddressOf HolidaysCollectionChanged
      End If
      ' The filter is re-run so masters already used by this site's holidays are hidden from the
      ' Add list.
      CType(FindResource("MasterHolidayOptionsCVS"), CollectionViewSource).View.Refresh()
    End If
  End Sub

  Private Sub HolidayDateSettings_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles HolidayDateSettings.DataContextChanged

    ' Take care of any left over binding group edits
    HolidayDateSettings.BindingGroup.CancelEdit()

    ' Begin the edit for proposed changes
    If HolidayDateSettings.DataContext IsNot Nothing AndAlso
       TypeOf (HolidayDateSettings.DataContext) Is SiteHoliday AndAlso
       CType(HolidayDateSettings.DataContext, SiteHoliday).Holiday.RecurrenceMode = HolidayRecurrenceMode.Advanced Then
      ' Only the Advanced mode holds week, day and month as proposals in the group. Other modes
      ' leave the group idle.
      HolidayDateSettings.BindingGroup.BeginEdit()
    End If

  End Sub

  Private Sub HolidayListing_SelectionChanged(sender As System.Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles HolidayListing.SelectionChanged
    ' This guard also ends the re-entry caused by resetting SelectedItem to the shown holiday.
    ' At that point details and selection are equal, so nothing runs again.
    If Not Object.Equals(HolidayDetails.DataContext, HolidayListing.SelectedItem) Then

      ' Validation and the prompt only apply while the shown holiday still belongs to the site.
      ' A holiday just removed is replaced without checks.
      If HolidayDetails.DataContext IsNot Nothing AndAlso
         TypeOf (HolidayDetails.DataContext) Is SiteHoliday AndAlso
         TypeOf (DataContext) Is SiteViewModel AndAlso
         CType(DataContext, SiteViewModel).Site.Holidays.Contains(DirectCast(HolidayDetails.DataContext, SiteHoliday)) Then

        ' Apply the proposed recurrence values.
        SetHolidayWithProposedRecurrenceValues()

        ' Stop the selected item from changing if there are validation errors.
        Dim validationMessages As New List(Of String)
        ' The Boolean result is discarded. Only the messages it adds to the list decide whether
        ' the user is asked.
        Call ValidationHelper.IsValid(HolidayDetails, validationMessages)
        If Validation.GetErrors(HolidayDateSettings).Count > 0 Then
          validationMessages.Add(CStr(Validation.GetErrors(HolidayDateSettings)(0).ErrorContent))
        End If

        Dim validationSummary As New StringBuilder()
        For Each message In validationMessages
          validationSummary.Append(message + Environment.NewLine)
        Next

        ' Display the message for confirmation if needed.
        If HolidayDetails.DataContext Is Nothing OrElse validationMessages.Count = 0 Then
          HolidayDetails.DataContext = DirectCast(HolidayListing.SelectedItem, SiteHoliday)
        Else
          Dim confirmMessage As String = String.Format(
              "{1}{0}{2}{0}{0}{3}",
              Environment.NewLine,
              validationSummary.ToString(),
              LocalizationExtension.GetResource("IfYouSwitchHolidaysYouMayLoseInvalidChanges"),
              LocalizationExtension.GetResource("WouldYouLikeToContinue"))
          ' The default button is No, so dismissing with Enter keeps the current holiday and its
          ' invalid edits on screen.
          If validationSummary.Length > 0 AndAlso
             MessageBox.Show(confirmMessage,
                             CStr(LocalizationExtension.GetResource("SiteHoliday")),
                             MessageBoxButton.YesNo,
                             MessageBoxImage.Stop, MessageBoxResult.No) = MessageBoxResult.No Then

            ' Continue to display the current holiday details.
            HolidayListing.SelectedItem = HolidayDetails.DataContext

          Else
            HolidayDetails.DataContext = DirectCast(HolidayListing.SelectedItem, SiteHoliday)
          End If
        End If

      Else
        HolidayDetails.DataContext = HolidayListing.SelectedItem
      End If
    End If
  End Sub

  Private Sub CultureChanged()
    ' Collapsing and re-showing the listing forces its items to lay out again after a culture
    ' change.
    HolidayListing.Visibility = Windows.Visibility.Collapsed
    HolidayListing.Visibility = Windows.Visibility.Visible
  End Sub

  Private Sub HolidayTypes_PreviewMouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles HolidayTypes.PreviewMouseUp
    ' A lambda expression can not be used as it will cause the preview mouse to be called twice.
    AddHolidayToSite(TryCast(If(TypeOf (HolidayTypes.SelectedItem) Is Holiday, HolidayTypes.SelectedItem, Nothing), Holiday))
  End Sub

  ''' <summary>
  ''' Adds a holiday to the site, deriving from a holiday master if exists.
  ''' </summary>
  ''' <param name="master">The master holiday.</param>
  Private Sub AddHolidayToSite(master As Holiday)

    ' Make sure that the database is still connected
    If Not DatabaseState.CanConnect Then
      ' The connection is checked before anything is added, so no holiday is created while
      ' offline.
      MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionAddFail"),
                      LocalizationExtension.GetResource("DatabaseConnectionLost"),
                      MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    Dim viewMdl = TryCast(DataContext, SiteViewModel)
    If (viewMdl.Site.Holidays Is Nothing) Then Return

    ' Make sure to add detail to a valid site.
    If HolidayDetails IsNot Nothing Then

      ' Add the holiday record to the site list.
      If viewMdl IsNot Nothing Then

        ' Get the new holiday
        Dim myHoliday = viewMdl.AddHoliday(master)
        ' Refresh reloads the site holidays with on-screen values kept and re-filters the
        ' masters, so the master just used drops out of the list.
        Refresh()

        ' Select the new holiday.
        If myHoliday IsNot Nothing Then
          HolidayTypes.SelectedItem = myHoliday
          HolidayDetails.DataContext = myHoliday
        End If

      End If
    End If
  End Sub


  Private Sub HolidaysCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
    If (e.Action = NotifyCollectionChangedAction.Add) Then
      Dim viewMdl = TryCast(DataContext, SiteViewModel)
      If viewMdl IsNot Nothing Then
        ' Select each added holiday
        For Each newItem As SiteHoliday In e.NewItems()
          ' Details are set before the selection so the SelectionChanged guard sees them equal
          ' and skips validation of the new item. When several items are added, the last one
          ' ends up selected.
          HolidayDetails.DataContext = newItem
          HolidayListing.SelectedItem = newItem
        Next
      End If
    End If
  End Sub

  ''' <summary>
  ''' Handles removal of a site holiday.
  ''' </summary>
  ''' <param name="sender">Object doing the deleting.</param>
  ''' <param name="e">The routed event arguments.</param>
  Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)

    ' Make sure that the database is still connected
    If Not DatabaseState.CanConnect Then
      MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"),
                      LocalizationExtension.GetResource("DatabaseConnectionLost"),
                      MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If

    Try

      ' Get the view model.
      Dim viewMdl = TryCast(DataContext, SiteViewModel)

      ' Get the item holiday being deleted.
      Dim item = TryCast(sender.DataContext, SiteHoliday)
      ' When the clicked button's context is not a SiteHoliday, nothing is deleted and no
      ' message is shown.
      If item Is Nothing Then Exit Try

      ' Confirm deletion
      If HelperFunctions.ConfirmDelete(Utils.GetResource("SiteHoliday"), item.Name, Title, True) Then
        viewMdl.Site.Holidays.Remove(item)
        ' Removing a holiday that uses a master makes that master selectable again in the Add
        ' list.
        If (item.Holiday.IsMaster) Then
          CType(FindResource("MasterHolidayOptionsCVS"), CollectionViewSource).View.Refresh()
        End If
      End If

    Catch ex As Security.SecurityException
      MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete"), LocalizationExtension.GetResource("Holidays")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
    Catch ex As ValvivioDatabaseConnectionLostException
      MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
    Catch ex As Exception

      ' Log all other errors.
      Dim aMessage = LocalizationExtension.GetResource("DeleteError")
      ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
      MessageBox.Show(aMessage, Title, MessageBoxButton.OK, MessageBoxImage.Error)

    End Try

  End Sub

  ''' <summary>
  ''' Saves the site's holidays to the database.
  ''' </summary>
  ''' <returns>True if the save was successful.</returns>
  Public Function Save() As Boolean Implements IAuroraSetupControl.Save

    ' Make sure that the database is still connected
    If Not DatabaseState.CanConnect Then
      MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                      LocalizationExtension.GetResource("DatabaseConnectionLost"),
                      MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    End If

    ' Make sure that permission has been granted
    Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
    ' The Edit-Holidays role is required before any validation or database work.
    If Not principal.IsInRole("Edit-Holidays") Then
      MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), LocalizationExtension.GetResource("Holidays")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
      Return False
    End If

    ' Track whether the save was successful.
    Dim success As Boolean = False

    ' Get the view model.
    Dim viewMdl As SiteViewModel = TryCast(DataContext, SiteViewModel)

    ' Validate the input.
    Dim validationSummaries As New List(Of String)
    Dim invalidPropertyErrors As New List(Of ValvivioValidationError)

    ' Apply the proposed recurrence values.
    SetHolidayWithProposedRecurrenceValues()

    If (viewMdl.Site.Holidays IsNot Nothing) Then
      ' `And` rather than `AndAlso` makes all three checks run even after one fails, so every
      ' error list is filled before the summary is built.
      If Not (IsValid() And
              ValidationHelper.IsValid(HolidayDetailsContent, validationSummaries) And
              viewMdl.Site.Holidays.Validate(invalidPropertyErrors)) Then

        ' Get the detailed errors
        If Validation.GetErrors(HolidayDateSettings).Count > 0 Then
          validationSummaries.Add(DirectCast(HolidayDateSettings.DataContext, SiteHoliday).Name + ": " + Validation.GetErrors(HolidayDateSettings)(0).ErrorContent)
        End If

        ' Track all the errors found so far.
        Dim uniqueSummaries As New List(Of String)
        For Each err As ValvivioValidationError In invalidPropertyErrors
          Dim source As String
          ' The instance's Name is used when it has a non-blank one. Otherwise the localized
          ' type name is used, falling back to the raw type name when no resource exists.
          If err.Instance.[GetType]().GetProperty("Name") IsNot Nothing AndAlso Not [String].IsNullOrWhiteSpace(err.Instance.Name) Then
            source = [String].Format("{0}: {1}", err.Instance.Name, err.ErrorMessage)
          Else
            Dim resource As [String] = LocalizationExtension.GetResource(err.Instance.[GetType]().Name)
            If [String].IsNullOrEmpty(resource) Then
              resource = err.Instance.[GetType]().Name
            End If
            source = [String].Format("{0}: {1}", resource, err.ErrorMessage)
          End If
          ' Duplicates are dropped while first-seen order is kept, with property errors listed
          ' before the UI summaries.
          If Not (uniqueSummaries.Contains(source)) Then
            uniqueSummaries.Add(source)
          End If
        Next
        For Each summary In validationSummaries
          If Not (uniqueSummaries.Contains(summary)) Then
            uniqueSummaries.Add(summary)
          End If
        Next

        ' Display the summary of errors.
        Dim s As New StringBuilder()
        For Each summary In uniqueSummaries
          s.AppendLine(summary)
        Next
        MessageBox.Show(s.ToString(), Title, MessageBoxButton.OK, MessageBoxImage.Error)

      Else

        Try

          ' Save the record.
          viewMdl.Site.Holidays.Save()
          success = True

        Catch ex As Security.SecurityException
          MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), LocalizationExtension.GetResource("Holidays")), Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioValidationException
          ' Let the user know that the value cannot be stored.
          ValidationHelper.RevalidateBindings(HolidayListing, ex.InvalidPropertyErrors)
          MessageBox.Show(ex.Message, Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioConcurrencyException
          ' Let the user know that the site has been modified and allow them to cancel.
          Dim windowTitle = LocalizationExtension.GetResource("ConcurrencyExceptionTitle")
          Dim concurrencyException = LocalizationExtension.GetResource("ConcurrencyExceptionMessage")
          ' No reloads the database values and leaves success False, so the caller sees the save
          ' as not done.
          If (MessageBox.Show(concurrencyException, windowTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No) Then
            ' Resolve the conflict by displaying the values from the database.
            viewMdl.Site.Holidays.Refresh(False)
          Else
            ' Resolve the conflict by displaying the current values on the screen.
            viewMdl.Site.Holidays.Refresh(True)
            ' Yes keeps the on-screen values and retries the save recursively. Each further
            ' conflict asks again, and the result of the retry becomes this call's result.
            success = Save()
          End If
        Catch ex As ValvivioDatabaseConnectionLostException
          ' Let the user know that the value cannot be stored.
          MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception

          ' Log all other errors.
          Dim eMessage = LocalizationExtension.GetResource("SaveError")
          ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
          MessageBox.Show(eMessage, LocalizationExtension.GetResource("SiteHoliday"), MessageBoxButton.OK, MessageBoxImage.Error)

        Finally

          ' Update the options.
          CType(HolidayScrollViewer.FindResource("HolidaysCVS"), CollectionViewSource).View.Refresh()

        End Try

      End If
    End If

    ' Return if the save was successful.
    Return success

  End Function

  Public Sub Refresh() Implements IAuroraSetupControl.Refresh
    Dim viewMdl As SiteViewModel = TryCast(DataContext, SiteViewModel)
    If (viewMdl.Site.Holidays IsNot Nothing) Then
      viewMdl.Site.Holidays.Refresh(True)
    End If
    CType(FindResource("MasterHolidayOptionsCVS"), CollectionViewSource).View.Refresh()
  End Sub

  Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit

    ' Make sure that the user wants to exit
    Dim canExit As Boolean = True

    ' Ask the user to decide on saving the values.
    Dim viewMdl As SiteViewModel = TryCast(DataContext, SiteViewModel)
    If viewMdl IsNot Nothing AndAlso viewMdl.Site.Holidays IsNot Nothing Then
      If viewMdl.Site.Holidays.WasModified Then
        ' Yes exits only if the save succeeds, and No rejects the changes and exits. Cancel or
        ' closing the box keeps the page open.
        Select Case MessageBox.Show(LocalizationExtension.GetResource("SaveChangesQuestion"),
                     LocalizationExtension.GetResource("ConfirmExit"),
                     MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
          Case MessageBoxResult.Yes
            Using New WaitCursor()
              canExit = Save()
            End Using
          Case MessageBoxResult.No
            Using New WaitCursor()
              viewMdl.Site.Holidays.RejectChanges()
            End Using
          Case Else
            canExit = False
        End Select
      End If
    End If

    ' Return the result
    Return canExit

  End Function

#End Region

#Region "Helper Methods"

  Public Function IsValid() As Boolean
    Dim holidayDateSettingsIsValid As Boolean = False
    Dim holidayObj As SiteHoliday = TryCast(HolidayDetails.DataContext, SiteHoliday)
    If holidayObj IsNot Nothing Then
      Dim master As Holiday = holidayObj.Holiday
      If master IsNot Nothing Then
        ' Any earlier date error is cleared so a stale error cannot count against the current
        ' check.
        Validation.ClearInvalid(HolidayDatePicker.GetBindingExpression(DatePicker.SelectedDateProperty))
        If (master.RecurrenceMode = HolidayRecurrenceMode.SingleDate) OrElse (master.RecurrenceMode = HolidayRecurrenceMode.DateRange) Then
          ' In date modes the start date is pushed to the source so its exception validation
          ' runs again.
          HolidayDatePicker.GetBindingExpression(DatePicker.SelectedDateProperty).UpdateSource()
          holidayDateSettingsIsValid = Validation.GetErrors(HolidayDatePicker).Count = 0
        Else
          ' Other modes check the group's proposals without writing them to the holiday.
          HolidayDateSettings.BindingGroup.ValidateWithoutUpdate()
          If Validation.GetErrors(HolidayDateSettings).Count = 0 Then
            holidayDateSettingsIsValid = True
          End If
        End If
      End If
    Else
      ' With no holiday shown there is nothing to check, so the page counts as valid.
      holidayDateSettingsIsValid = True
    End If
    Return holidayDateSettingsIsValid
  End Function

  Private Sub RecurrenceMode_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

    ' Take care of any left over binding group edits
    HolidayDateSettings.BindingGroup.CancelEdit()

    ' Begin the edit for proposed changes
    If RecurrenceMode.SelectedValue = HolidayRecurrenceMode.Advanced Then
      HolidayDateSettings.BindingGroup.BeginEdit()
    End If

  End Sub

  ''' <summary>
  ''' Sets the holiday details current pending recurrence values so long as the values are valid.
  ''' </summary>
  Private Sub SetHolidayWithProposedRecurrenceValues()

    ' Get the holiday that is being changed
    Dim holidayObj As SiteHoliday = TryCast(HolidayDetailsContent.DataContext, SiteHoliday)
    If holidayObj IsNot Nothing AndAlso DirectCast(holidayObj.Parent, Site).Holidays.Contains(holidayObj) Then

      ' Make sure that a change has in fact occured and update the binding collections if needed.
      ' This is to make sure that the instance doesn't loose any Holiday master information it did not originally have.
      Dim master As Holiday = holidayObj.Holiday
      If master IsNot Nothing Then
        ' The group rules are checked against the proposed values without writing them, so an
        ' invalid pattern never reaches the holiday.
        If HolidayDateSettings.BindingGroup.ValidateWithoutUpdate Then

          ' Make sure that the binding group has items
          Dim bindingGroup As BindingGroup = HolidayDateSettings.BindingGroup
          If bindingGroup.Items.Count > 0 Then

            ' Set the values for the advanced recurrence pattern.
            If master.RecurrenceMode = HolidayRecurrenceMode.Advanced Then
              ' The commit writes the proposals only after they passed validation. The error
              ' check below covers failures during the commit itself.
              HolidayDateSettings.BindingGroup.CommitEdit()

              ' Make sure that the commit was successful before processing
              If Validation.GetErrors(HolidayDateSettings).Count = 0 Then

                ' Set the proposed holiday pattern as the primary holiday pattern
                Try
                  ' The values come from the binding group, which can still hold proposals after
                  ' the commit, rather than from the holiday itself.
                  Dim proposedWeek As Integer = CInt(bindingGroup.GetValue(master, NameOf(master.RecurrenceWeek)))
                  Dim proposedDay As FirstDayOfWeek = CType(CInt(bindingGroup.GetValue(master, NameOf(master.RecurrenceDay))), FirstDayOfWeek)
                  Dim proposedMonth As Integer = CInt(bindingGroup.GetValue(master, NameOf(master.RecurrenceMonth)))
                  Dim isWeekChanged As Boolean? = (proposedWeek <> master.RecurrenceWeek)
                  Dim isDayChanged As Boolean? = (CInt(proposedDay) <> master.RecurrenceDay)
                  Dim isNewPattern As Boolean? = isWeekChanged OrElse isDayChanged
                  Dim isMonthChanged As Boolean? = (proposedMonth <> master.RecurrenceMonth)
                  isNewPattern = isNewPattern OrElse isMonthChanged
                  ' SetRecurrencePattern is only called when week, day or month differs. For
                  ' example, proposing week 2, day 1, month 5 against a stored 2, 1, 5 changes
                  ' nothing.
                  If (isNewPattern) Then
                    master.SetRecurrencePattern(proposedWeek, CInt(proposedDay), proposedMonth)
                  End If
                Catch ex As ValueUnavailableException
                  ' This catch purposely does nothing as a value unavailable has been detected.
                  ' Such an exception likely came from reading the Recurrence properties, so skip processing at this point.
                End Try

              End If
            End If
          End If
        End If
      End If
    End If
  End Sub

  Private Sub HolidayDateSettings_LostFocus(sender As Object, e As RoutedEventArgs) Handles HolidayDateSettings.LostFocus
    ' Always validate the content of the holiday date settings when data entry is in progress then focus is lost.
    If Not HolidayDateSettings.IsKeyboardFocusWithin Then
      IsValid()
    End If
  End Sub

#End Region

#Region "Properties"

  Public ReadOnly Property PageManager() As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
    Get
      Return _pageManager
    End Get
  End Property

#End Region

#Region "Methods"

  Friend Sub Initialize(site As Site) Implements IAuroraSetupControl.Initialize
    ' The new view model raises DataContextChanged, which hooks the holiday list and re-filters
    ' the masters.
    DataContext = New SiteViewModel(site)
    SitesListing.SelectedItem = site
  End Sub

#End Region

#Region "Top-level Navigation"

  Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
    _pageManager.SitesListing_SelectionChanged(sender, e)
  End Sub

  Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)

    ' Confirm that the user wants to exit
    If DatabaseState.CanConnect AndAlso ConfirmExit() Then

      ' Disconnect the exit top-level navigation event
      RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

    Else
      e.Cancel = True
    End If
  End Sub

#End Region

#Region "Holiday Search"

  Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)

    ' Make sure that a valid holiday is being added to the filter list.
    If e.Item IsNot Nothing AndAlso DataContext IsNot Nothing Then
      If CType(DataContext, SiteViewModel).Site.Holidays IsNot Nothing Then

        ' Hide any existing recordings for the holiday.
        ' Use a concurrent for loop to stop checking the items early.
        Parallel.ForEach(CType(DataContext, SiteViewModel).Site.Holidays,
          Sub(sHoliday As SiteHoliday, [loop] As ParallelLoopState)
            ' Any thread that finds a site holiday using this master sets Accepted to False. No
            ' thread sets it back, so the item is hidden if any match exists.
            If (sHoliday.Holiday.Equals(e.Item)) Then

              ' Stop the loop and hide.
              e.Accepted = False
              ' Stop only prevents new iterations. Iterations already running may still finish
              ' and set the same False value.
              [loop].Stop()
            End If
          End Sub)
      End If
    End If
  End Sub
#End Region

#Region "Firmware Information"

  ''' <summary>
  ''' Method for showing updated firmware information on the product.
  ''' </summary>
  ''' <param name="sender">Object calling this method.</param>
  ''' <param name="e">Event related arguments.</param>
  Private Sub FirmwareInformation(sender As Object, e As RoutedEventArgs)
    ' Opens the help file topic with no owner control.
    System.Windows.Forms.Help.ShowHelp(Nothing, "AuroraClient.chm", System.Windows.Forms.HelpNavigator.Topic, "New_Firmware.htm")
  End Sub
#End Region

End Class
