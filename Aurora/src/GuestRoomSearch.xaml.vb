Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

Public Class GuestRoomSearch
  Friend Event GuestCreated(ByVal sender As Object, ByVal e As GuestCardEventArgs)

  Private _showOccupancyOptionControls As Boolean
  Public Property ShowOccupancyOptionControls As Boolean
    Get
      Return _showOccupancyOptionControls
    End Get
    Set(value As Boolean)
      _showOccupancyOptionControls = value
      If _showOccupancyOptionControls Then
        OccupationStateControls.Visibility = Windows.Visibility.Visible
      Else
        ' Collapsed, rather than Hidden, also gives up the row's layout space.
        OccupationStateControls.Visibility = Windows.Visibility.Collapsed
      End If
    End Set
  End Property

  Private _guestPerson As Person
  Public Property GuestPerson As Person
    Get
      Return _guestPerson
    End Get
    Set(value As Person)
      _guestPerson = value
    End Set
  End Property

  Private _sortByOptions As New Generic.Dictionary(Of String, String)
  Private _sortDirectionOptions As New Generic.Dictionary(Of String, String)
  Private _dir As ListSortDirection
  Private _pageSearchCriteria As DoorSearchCriteria

  Public Sub New()
    InitializeComponent()

    _pageSearchCriteria = TryCast(FindResource("SearchCriteria"), DoorSearchCriteria)
    ' The keys ASC and DESC are what SortBy_SelectionChanged compares against; only the displayed
    ' values are localized.
    _sortDirectionOptions.Add("ASC", ResourceTools.LocalizationExtension.GetResource("Ascending", Nothing))
    _sortDirectionOptions.Add("DESC", ResourceTools.LocalizationExtension.GetResource("Descending", Nothing))
    SortDirection_Options.ItemsSource = _sortDirectionOptions

    '  Retrieve the filter object
    Dim rf As DoorSearchCriteria = TryCast(FindResource("SearchCriteria"), DoorSearchCriteria)
    If Not rf Is Nothing Then
      '  When the filter object fires the Property Changed event, call the FilterPropertyChanged 
      '  method
      AddHandler rf.PropertyChanged, AddressOf FilterPropertyChanged
    End If
  End Sub

  Public Sub New(guestPerson As Person)
    Me.New()

    _guestPerson = guestPerson
  End Sub
  ''' <summary>
  ''' Selects the first of the user's sites when no site is selected yet;
  ''' otherwise refreshes the search results.
  ''' </summary>
  Private Sub Page_Loaded(sender As Object, e As System.Windows.RoutedEventArgs)
    ' The site is defaulted only when none is selected yet, so reloading the page keeps the user's
    ' choice. A principal that is not a ValvivioPrincipal, or has no sites, gets a plain refresh
    ' instead.
    If Not SitesListing Is Nothing AndAlso SitesListing.SelectedIndex < 0 AndAlso TypeOf Threading.Thread.CurrentPrincipal Is ValvivioPrincipal AndAlso DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites.Count > 0 Then
      ' Default the siteListing setting to the top site in the list. It should force 
      ' the RefreshFilter method to execute.
      SitesListing.SelectedItem = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites(0)
    Else
      RefreshFilter()
    End If
  End Sub

  ''' <summary>
  ''' Eliminates a problem that, when this page is reopen from the navigation tree,
  ''' the multiselect may still contain items from the prior opening of the page and
  ''' the new selection may be added to the other items rather than the view having
  ''' a new selection.
  ''' </summary>
  Private Sub DeselectItemWhenLostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
    ' DoorsGrid is a ListBox, so the DataGrid cast throws. The empty catches let one handler serve
    ' either control type.
    Try
      DirectCast(sender, ListBox).SelectedItem = Nothing
    Catch ex As Exception
      'pass
    End Try
    Try
      DirectCast(sender, DataGrid).SelectedItem = Nothing
    Catch ex As Exception
      'pass
    End Try
  End Sub
  Private Sub PrepareLookupTable()
    Dim filter As DoorSearchCriteria = TryCast(FindResource("SearchCriteria"), DoorSearchCriteria)
    If Not filter Is Nothing Then
      filter.Search()
    End If
  End Sub
  Private Sub RefreshFilter()
    If DoorsGrid Is Nothing Then
      Return
    End If

    Using New WaitCursor
      ' When _sortDirChanged is False, the search runs again; otherwise only the current view is
      ' refreshed over the rows already loaded.
      If Not _sortDirChanged Then
        PrepareLookupTable()
        Dim filter As DoorSearchCriteria = TryCast(FindResource("SearchCriteria"), DoorSearchCriteria)
        ' Raising the results notification makes the ListBox binding on SearchResultsTable read
        ' the new results.
        filter.RaiseResultsChangeNotification()
      Else
        If Not DoorsGrid.ItemsSource Is Nothing Then
          CollectionViewSource.GetDefaultView(DoorsGrid.ItemsSource).Refresh()
        End If
      End If
    End Using
  End Sub
  ''' <summary>
  ''' Handles the Property Changed event that we receive from the DoorSearchCriteria object
  ''' </summary>
  Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
    ' Only filter edits start the delay; changes to SearchResultsTable, SearchResults or
    ' SortDirection are skipped so that publishing results does not trigger another search.
    If String.Compare(e.PropertyName, "SearchResultsTable", True) <> 0 And String.Compare(e.PropertyName, "SearchResults", True) <> 0 And String.Compare(e.PropertyName, "SortDirection", True) <> 0 Then
      '  When one of the filters is changed, then delay the application of that filter
      '  in case other filter changes are coming.  Otherwise, we will try to update the Results for each
      '  filter change and the user will be distracted by a flickering view.
      SyncLock waitTimerLock
      If waitTimer Is Nothing Then
        ' AutoReset is False, so the timer fires once, 400 ms after it is enabled.
        waitTimer = New Timers.Timer(400)
        AddHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
        waitTimer.BeginInit()
        waitTimer.AutoReset = False
        waitTimer.Enabled = True
        waitTimer.EndInit()
      Else
        ' Stop then Start restarts the 400 ms countdown, so five keystrokes 100 ms apart give one
        ' search about 400 ms after the last one.
        waitTimer.Stop()
        waitTimer.Start()
      End If
      End SyncLock
    End If
  End Sub

  ''' <summary>
  ''' Time has elapsed since the last filter changed notification so apply 
  ''' the filter object
  ''' </summary>
  Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
    ' The timer is thrown away here, so the next filter change builds a fresh one through the
    ' Nothing check above.
    SyncLock waitTimerLock
    If waitTimer Is Nothing Then Return
    waitTimer.Stop()
    RemoveHandler waitTimer.Elapsed, AddressOf WaitTimerElapsed
    waitTimer.Close()
    waitTimer.Dispose()
    waitTimer = Nothing
    End SyncLock
    ' System.Timers.Timer raises Elapsed on a thread-pool thread, so the refresh, which touches
    ' the ListBox and resources, must be marshalled to the UI thread.
    Dispatcher.BeginInvoke(Sub() RefreshFilter())
  End Sub

  Protected WithEvents waitTimer As Timers.Timer
  Private ReadOnly waitTimerLock As New Object

  ''' <summary>
  ''' Takes the selected item from the SortDirection list box and sort the grid
  ''' </summary>
  Private Sub SortBy_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs)
    If DoorsGrid Is Nothing Then
      Return
    End If

    _dir = ComponentModel.ListSortDirection.Ascending
    ' SelectedValue is the dictionary key ("ASC" or "DESC") because SelectedValuePath is Key. With
    ' no selection the sort stays Ascending.
    If Not SortDirection_Options Is Nothing AndAlso SortDirection_Options.SelectedValue = "DESC" Then
      _dir = System.ComponentModel.ListSortDirection.Descending
    ElseIf Not SortDirection_Options Is Nothing AndAlso SortDirection_Options.SelectedValue = "ASC" Then
      _dir = ComponentModel.ListSortDirection.Ascending
    End If

    Dim view As ICollectionView = CollectionViewSource.GetDefaultView(DoorsGrid.ItemsSource)

    If Not view Is Nothing Then
      'Clear the existing sorts then use the property name and direction selected
      'by the user to re-sort the view.
      If True Then
        Dim _newSort As New List(Of ComponentModel.SortDescription)
        '  Remember the properties of all of the sorted columns and
        '  the directions to sort.  Change all previously sorted columns
        '  to use the currently selected direction. 
        For Each sd As ComponentModel.SortDescription In view.SortDescriptions
          ' Only columns that are already sorted get the new direction. If the view has no
          ' SortDescriptions, changing the direction sorts nothing.
          _newSort.Add(New ComponentModel.SortDescription(sd.PropertyName, _dir))
        Next

        view.SortDescriptions.Clear()

        '  Order the sorts in the same order that they were stored in the 
        '  SortDescriptions list.
        For Each sd As ComponentModel.SortDescription In _newSort
          view.SortDescriptions.Add(sd)
        Next
      End If
    End If

    ' The previous override cursor is kept, so an outer wait cursor is restored rather than
    ' cleared.
    Dim showWaitCursor As Cursor = Mouse.OverrideCursor

    '  Inform the user that the request is being processed
    Mouse.OverrideCursor = Cursors.Wait

    If Not view Is Nothing Then
      view.Refresh()
    End If

    '  Restore the mouse setting
    Mouse.OverrideCursor = showWaitCursor

  End Sub

  Private _sortDirChanged As Boolean

  Public Sub Refresh()
    RefreshFilter()
  End Sub

  Private Sub ClearSearchButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
    Dim rf As DoorSearchCriteria = TryCast(FindResource("SearchCriteria"), DoorSearchCriteria)
    If Not rf Is Nothing Then
      rf.Clear()
    End If
  End Sub

#Region " Data Grid handlers "
  ''' <summary>
  ''' Limits the person types that are shown to those set up to be visitors
  ''' when the user may only view visitors.
  ''' </summary>
  Private Sub PersonType_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
    Dim p As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
    ' Without a ValvivioPrincipal, or without the ViewVisitorsOnly role, every person type is
    ' accepted.
    If Not p Is Nothing AndAlso p.IsInRole("ViewVisitorsOnly") Then
      If Not DirectCast(e.Item, PersonType).IsVisitor Then
        e.Accepted = False
      Else
        e.Accepted = True
      End If
    Else
      e.Accepted = True
    End If
  End Sub
#End Region
#Region " SiteListing code "

  ''' <summary>
  ''' Takes the selected site in the SitesListing comboBox and copies it to the
  ''' _pageSearchCriteria.
  ''' </summary>
  Private Sub SitesListing_SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
    ' Clearing the selection also clears SiteID, so the search stops filtering on the previously
    ' chosen site.
    If SitesListing Is Nothing OrElse SitesListing.SelectedItem Is Nothing Then
      _pageSearchCriteria.SiteID = Guid.Empty
    Else
      ' Items come from the principal's Sites, so SelectedItem is cast as a Site.
      _pageSearchCriteria.SiteID = DirectCast(SitesListing.SelectedItem, Site).ID
    End If
  End Sub

#End Region

#Region " Add guest to room "

  Private Sub GuestCardNumber_PreviewMouseLeftButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    ' The connection is checked before any Person is created, so nothing is left half-built when
    ' the database is unreachable.
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionAddFail", Nothing), ResourceTools.LocalizationExtension.GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
      Return
    End If
    Using New WaitCursor
      Dim drv As DataRowView = TryCast(DirectCast(sender, FrameworkElement).DataContext, DataRowView)
      If Not drv Is Nothing Then
        Dim guestDoorEntry As DataRow = drv.Row
        If Not guestDoorEntry Is Nothing Then

          '  This form may be called from an instance where the user is moving
          '  a person to a room/bed.  GuestPerson will then be the person being
          '  moved.  If this instance of this form is not being called from the
          '  person being moved instance of the form, we will be creating a new
          '  person and assigning a card to them in this routine.
          Dim newGuest As Boolean = (GuestPerson Is Nothing)
          Dim assignedPerson As Person = Nothing
          Dim assignedCredential As Credential = Nothing
          If newGuest Then
            '  This instance is being used to create a new guest
            '  so we will need to create a new Person in the 
            '  guest's Site container.
            assignedPerson = DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Create()
          Else
            '  Assign this instance's person to the room as a new 
            '  guest/
            assignedPerson = GuestPerson
          End If

          '  Get the boardview grid selected site
          Dim selectedSite As Site = DirectCast(SitesListing.SelectedItem, Site)

          Try
            '  We have retrieved the guestDoorEntry data row and the
            '  assignedPerson to assign to the Door entry.
            '  See whether this Credential is currently owned by a person.
            '  If the card is currently assigned to a person, call the 
            '  Credential's ReassignCredential method.
            If Not IsDBNull(guestDoorEntry("OwnerID")) AndAlso Not IsDBNull(guestDoorEntry("CredentialID")) AndAlso Not IsDBNull(guestDoorEntry("CardFormatID")) Then
              Dim foundPerson As Person = (From g As Person In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People Where g.ID = CType(guestDoorEntry("OwnerID"), Guid)).FirstOrDefault
              If foundPerson Is Nothing Then
                'Refresh the People in User list in case this card has recently
                'been issued to a guest
                DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(False)
                foundPerson = (From g As Person In DirectCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People Where g.ID = CType(guestDoorEntry("OwnerID"), Guid)).FirstOrDefault
              End If
              If Not foundPerson Is Nothing Then
                '  We have found a Person who is already claiming this credential

                '  When accepting a card that is currently being used by someone alse, give a 
                '  full explanation of what will be done to the other holder of the card.
                If Not IsDBNull(guestDoorEntry("ValidTo")) Then
                  '  The current card holder will be given an expired credential.  This action
                  '  requires that the new holder provide a guest that will apply for a new 
                  '  credential.
                  Dim msg As String = ResourceTools.LocalizationExtension.GetResource("ConfirmReassigningExpiredCard", Nothing)

                  Dim title As String = ResourceTools.LocalizationExtension.GetResource("ConfirmDeleteCredential", Nothing)
                  Dim dt As Date = guestDoorEntry("ValidTo")
                  ' A ValidTo later than Now selects the current-card wording; an equal or past
                  ' ValidTo keeps the expired-card wording. The title is the same either way.
                  If dt > Now Then
                    msg = ResourceTools.LocalizationExtension.GetResource("ConfirmReassigningCurrentCard", Nothing)
                  Else
                    title = ResourceTools.LocalizationExtension.GetResource("ConfirmDeleteCredential", Nothing)
                  End If

                  ' Yes goes on to reassign and Cancel stops without change. No hands the existing
                  ' holder to the parent. A row with a null ValidTo skips this prompt and
                  ' reassigns straight away.
                  Select Case MessageBox.Show(msg, title, MessageBoxButton.YesNoCancel)
                    Case MessageBoxResult.Yes
                      'We have been given the go ahead to reassign this
                      'credential
                    Case MessageBoxResult.Cancel
                      'We were asked not to proceed with anything
                      If newGuest Then
                        assignedPerson.RejectChanges()
                      End If
                      Return
                    Case Else
                      'We were asked not to proceed with this and to
                      'display a form for viewing this guest and their
                      'existing credential.
                      If newGuest Then
                        assignedPerson.RejectChanges()
                      End If

                      '  Notify the parent that a guest already has this card and 
                      '  the card has been provided.
                      RaiseEvent GuestCreated(Me, New GuestCardEventArgs(foundPerson))
                      Return
                  End Select
                End If

                Dim foundCredential As Credential = (From c As Credential In foundPerson.Credentials Where c.ID = CType(guestDoorEntry("CredentialID"), Guid)).FirstOrDefault
                Dim foundCardFormat = (From cf As CardFormat In ApplicationSettings.CardFormats Where cf.ID = CType(guestDoorEntry("CardFormatID"), Guid)).FirstOrDefault

                ' Reassignment happens only if the holder still has this credential. Otherwise the
                ' assigned person gets a new credential for the room.
                If Not foundCredential Is Nothing Then
                  assignedCredential = Credential.ReassignCredential(foundCredential, foundCardFormat, assignedPerson)
                Else
                  '  The foundPerson does not hold this credential any more, so the
                  '  assignedPerson gets a new guest credential for the room.
                  assignedCredential = assignedPerson.Credentials.CreateBESTGuest(guestDoorEntry, selectedSite)
                End If
              Else
                MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("ExistingGuestNotFoundProblem", Nothing), ResourceTools.LocalizationExtension.GetResource("Error", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
                ' Setting assignedPerson to Nothing suppresses the GuestCreated event below.
                If newGuest Then
                  assignedPerson.RejectChanges()
                End If
                assignedPerson = Nothing
              End If
            Else
              '  This must be a temporary room pass creation.  We will always create
              '  a new credential for the room pass.
              assignedCredential = assignedPerson.Credentials.CreateBESTGuest(guestDoorEntry, selectedSite)
            End If
          Catch vex As DataAnnotations.ValidationException
            MessageBox.Show(vex.Message, ResourceTools.LocalizationExtension.GetResource("Error", Nothing), MessageBoxButton.OK, MessageBoxImage.Exclamation)
            ' Only a Person created by this handler is rolled back; a passed-in GuestPerson is not
            ' touched.
            If newGuest AndAlso Not assignedPerson Is Nothing Then
              assignedPerson.RejectChanges()
            End If
            Return
          Catch ex As Exception
            If newGuest AndAlso Not assignedPerson Is Nothing Then
              assignedPerson.RejectChanges()
            End If
            ' The exception is rethrown after the rollback, so the caller still sees the failure.
            Throw ex
          End Try

          '  A requirement of this Guest Search used by tasks is that the newly 
          '  created guest can be used to move existing guest.  Pass the Person
          '  containing the new Credential to the parent of this control so 
          '  that it can use it.

          If Not assignedPerson Is Nothing Then
            '  Notify the parent that the room has been provied.
            RaiseEvent GuestCreated(Me, New GuestCardEventArgs(assignedPerson) With {.NewCard = assignedCredential})

          End If
        End If
      End If
    End Using

  End Sub
#End Region


End Class
