' Lists people in a grid and narrows it to the people whose IDs the data layer returns for the
' criteria held in the "SearchCriteria" resource. The grid's default view is filtered against a
' keyed ID table that PrepareLookupTable rebuilds. In automatic mode, each criteria change
' restarts a 400 ms one-shot timer, and when it expires RefreshFilter is queued on the UI thread.
' In manual mode, only the Search button runs the query. Double-clicks and the add command put a
' Person into the shared edit page's DataContext and navigate to it, while removal deletes through
' the current principal's People collection after a confirmation.
Imports System.ComponentModel
Imports System.Data.Linq
Imports System.Security
Imports System.Timers
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls

Public Class PersonSearch
    'Commands
    Public Shared RemovePersonCommand As New RoutedCommand
    ''' <summary>
    ''' Attached to AddPersonButton in the constructor; its handler checks connectivity and catches
    ''' its own errors.
    ''' </summary>
    Friend Property AddPersonCommand As New Commands.RelayCommand(AddressOf AddPerson)

    'Member Variables
    Private _personPage As Page
    ''' <summary>
    ''' Maps the internal key to localized resource text, and serves as the SortBy list's items
    ''' source.
    ''' </summary>
    Private _sortByOptions As New Dictionary(Of String, String)
    Private _sortDirectionOptions As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set by a credential double-click so that the next PeopleGrid double-click handler returns
    ''' once without navigating, instead of replacing the credential's person with the grid
    ''' selection.
    ''' </summary>
    Private _fromCredentialsGrid As Boolean = False
    ''' <summary>
    ''' Holds the IDs of people matching the current criteria; PersonFilter needs a primary key on
    ''' it, because DataTable.Rows.Find throws when the table has none.
    ''' </summary>
    Private foundItems As New DataTable ' <-- Prepare a Filter table

    ''' <summary>
    ''' editPage is reused for both adding and editing; only its DataContext changes between
    ''' navigations.
    ''' </summary>
    Sub New(editPage As Page)
        InitializeComponent()
        AddPersonButton.Command = AddPersonCommand
        _personPage = editPage

        ' Note the user permissions / policy on the manual search
        CheckSearchType()

        ' Define "Foundlist" columns and set a primary key allowing for quick "Seek" operations
        Dim newColumn As DataColumn = foundItems.Columns.Add("ID", GetType(System.Guid))
        ' The single Guid key column lets PersonFilter test membership with one indexed Rows.Find
        ' per grid row instead of scanning.
        foundItems.PrimaryKey = New DataColumn() _
            {newColumn}

        'Populate the Sort List
        _sortByOptions.Add("GivenName", GetResource("GivenName", Nothing))
        _sortByOptions.Add("Surname", GetResource("Surname", Nothing))
        _sortByOptions.Add("Type", GetResource("Type", Nothing))
        SortBy.ItemsSource = _sortByOptions

        _sortDirectionOptions.Add("ASC", GetResource("Ascending", Nothing))
        _sortDirectionOptions.Add("DESC", GetResource("Descending", Nothing))
        SortDirection.ItemsSource = _sortDirectionOptions

        ' GetDefaultView returns Nothing when ItemsSource is Nothing, so the filter is attached
        ' only if the grid already has a source at construction.
        Dim v As System.ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
        If v IsNot Nothing Then v.Filter = AddressOf PersonFilter

        ' Keeps the criteria's WorkingSite in step with the application-wide current site after
        ' construction.
        AddHandler PersistantData.PropertyChanged, AddressOf PersistentDataChanged
    End Sub

    ''' <summary>
    ''' Fails early with a message when the database is unreachable, then creates a new Person and
    ''' opens the edit page on it; nothing happens if the principal has no People collection.
    ''' </summary>
    Private Sub AddPerson()
        If DatabaseState.CanConnect = False Then
            DisplayErrorMessage(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return
        End If

        Try
            ' Add Button is only visible when the user can create new People, so no need to explicitly check them here
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People IsNot Nothing Then
                _personPage.DataContext = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Create()
                NavigationService.Navigate(_personPage)
            End If
        Catch ex As SecurityException
            Dim pageTitle As String = GetResource("People", Nothing)
            DisplayErrorMessage(String.Format(GetResource("NoPermissionToAdd", Nothing), pageTitle), pageTitle)
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayErrorMessage(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        Catch ex As Exception
            DisplayExceptionMessage(ex.Message, GetResource("People", Nothing), ex)
        End Try
    End Sub

    Private Sub RemovePerson_Executed(ByVal sender As Object, ByVal e As ExecutedRoutedEventArgs)
        If DatabaseState.CanConnect = False Then
            DisplayErrorMessage(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
            Return
        End If

        Try
            ' The command must come from a Button whose DataContext is a Person; any other source
            ' throws a cast exception that the general handler reports.
            Dim itemToRemove As Person = CType(CType(e.OriginalSource, Button).DataContext, Person)
            If itemToRemove IsNot Nothing Then
                Dim message As String = String.Format(GetResource("ConfirmPersonDeletion", Nothing), itemToRemove.Name)
                ' No is the default result, so dismissing the dialog or pressing Enter never
                ' deletes.
                If MessageBox.Show(message, Title, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) = MessageBoxResult.Yes Then
                    CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Delete(itemToRemove)
                End If
            End If
        Catch ex As SecurityException
            Dim pageTitle As String = GetResource("People", Nothing)
            DisplayErrorMessage(String.Format(GetResource("NoPermissionToDelete", Nothing), pageTitle), pageTitle)
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayErrorMessage(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing))
        Catch ex As Exception
            DisplayExceptionMessage(ex.Message, GetResource("People", Nothing), ex)
        End Try
    End Sub

    Private Sub RemovePerson_CanExecute(ByVal sender As Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
        ' Enables the remove command only for principals in the "Delete-People" role, re-evaluated
        ' whenever WPF requeries commands.
        If Threading.Thread.CurrentPrincipal.IsInRole("Delete-People") Then
            e.CanExecute = True
        Else
            e.CanExecute = False
        End If
    End Sub

    Private Sub DeselectItemWhenLostFocus(sender As Object, e As RoutedEventArgs)
        ' Clearing selection on lost focus lets the same credential be double-clicked again later.
        CType(sender, ListBox).SelectedItem = Nothing
    End Sub

    Private Sub CredentialsGrid_MouseDoubleClick(sender As System.Object, e As System.Windows.Input.MouseButtonEventArgs)
        Using New WaitCursor
            Dim selectedCredential As Credential = CType(CType(sender, ListBox).SelectedItem, Credential)
            If selectedCredential IsNot Nothing Then
                Dim selectedPerson As Person = selectedCredential.Person
                _fromCredentialsGrid = True
                _personPage.DataContext = selectedPerson
                CType(_personPage, PersonPage).SelectedCredential = selectedCredential
                ' PeopleGrid.Items is the filtered, sorted view, so paging on the edit page
                ' follows the current search results.
                CType(_personPage, PersonPage).SetPagingSource(PeopleGrid.Items)
                NavigationService.Navigate(_personPage)
            End If
        End Using
    End Sub

    Private Sub PeopleGrid_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        Using New WaitCursor
            ' Consumes the flag set by the credential handler so that only one navigation happens
            ' for that click.
            If _fromCredentialsGrid Then
                _fromCredentialsGrid = False
                Exit Sub
            End If
            ' Load the person into the grid if the Grid was double clicked
            If PeopleGrid.SelectedItem IsNot Nothing Then
                CType(_personPage, PersonPage).SetPagingSource(PeopleGrid.Items)
                _personPage.DataContext = CType(PeopleGrid.SelectedItem, Person)
                NavigationService.Navigate(_personPage)
            End If
        End Using
    End Sub

    Private Sub Page_Loaded(sender As Object, e As RoutedEventArgs)
        ' Add button visibility is bound to "AllowValvivioPeopleWrite" setting, so changing the setting while people management is open doesn't change the add button.
        ' So we need to requery that binding when we return to this page in case the settings have changed.
        AddPersonButton.GetBindingExpression(Button.VisibilityProperty).UpdateTarget()

        ' Re-Check Search Type each time the form is loaded
        CheckSearchType()

        ' Automatic mode re-queries on every load; manual mode keeps the previous results until
        ' Search is pressed.
        If Not ManualSearch Then RefreshFilter()

        'Refresh the filter upon loading
        System.Windows.Data.CollectionViewSource.GetDefaultView(PersonTypeFilterComboBox.ItemsSource).Refresh()
        ' Refreshing this view re-runs PersonType_Filter, so the type list follows the current
        ' user's visitors-only role; sender must be an element that can find the resource.
        CType(sender.FindResource("FilteredPersonTypeCVS"), System.Windows.Data.CollectionViewSource).View.Refresh()

        ' The custom identifier fields are shown only when settings exist and the identifier is
        ' enabled, and the label then takes its configured name.
        If ApplicationSettings.AppSettings IsNot Nothing AndAlso ApplicationSettings.AppSettings.CustomPersonIdentifier.IsEnabled Then
            CustomPersonIDLabel.Content = ApplicationSettings.AppSettings.CustomPersonIdentifier.Name
            CustomPersonIDFields.Visibility = Visibility.Visible
        Else
            CustomPersonIDFields.Visibility = Visibility.Collapsed
        End If

        NameFilterText.Focus()
    End Sub

    ''' <summary>
    ''' True when the user's preferences ask for searching on demand instead of on every criteria
    ''' change.
    ''' </summary>
    Private ManualSearch As Boolean
    Private Sub CheckSearchType()
        ManualSearch = False
        ' A non-Nothing principal is assumed to be a ValvivioPrincipal; any other type makes the
        ' cast throw.
        If Threading.Thread.CurrentPrincipal IsNot Nothing Then
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
                ManualSearch = True
            End If
        End If

        Dim criteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        ' Syncs the site here as well as in PersistentDataChanged, because the site may have
        ' changed while this page was not loaded.
        If criteria IsNot Nothing AndAlso PersistantData.CurrentSite <> criteria.WorkingSite Then
            criteria.WorkingSite = PersistantData.CurrentSite
        End If

        ' The handler is removed before it is added, so repeated calls from the constructor and
        ' every load leave at most one subscription; manual mode leaves none, so edits trigger no
        ' search.
        If ManualSearch Then
            RemoveHandler criteria.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Visible
        Else
            RemoveHandler criteria.PropertyChanged, AddressOf FilterPropertyChanged
            AddHandler criteria.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Clears the old table, then replaces it with the data layer's result for the criteria; if no
    ''' criteria resource is found, the table stays cleared and the filter hides every row.
    ''' </summary>
    Private Sub PrepareLookupTable()
        If foundItems IsNot Nothing Then
            foundItems.Clear()
        End If

        Dim criteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If criteria IsNot Nothing Then
            foundItems = CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.GetFilteredPeopleTable(criteria)
        End If

    End Sub

    Private Sub RefreshFilter()
        ' Guards against calls made before the grid exists, such as a queued refresh arriving
        ' early.
        If PeopleGrid Is Nothing Then Exit Sub

        Using New WaitCursor
            PrepareLookupTable()

            If PeopleGrid.ItemsSource IsNot Nothing Then
                System.Windows.Data.CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource).Refresh()
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Debounces criteria edits. For example, if three keys are typed 100 ms apart, the first
    ''' change creates the timer and the next two restart it, so one refresh runs 400 ms after the
    ''' last key.
    ''' </summary>
    Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)
        SyncLock _waitTimerLock
        If WaitTimer Is Nothing Then
            ' AutoReset False makes the timer fire once, after which WaitTimerElapsed disposes it.
            WaitTimer = New System.Timers.Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            WaitTimer.BeginInit()
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            WaitTimer.Stop()
            WaitTimer.Start()
        End If
        End SyncLock
    End Sub

    Private ReadOnly _waitTimerLock As New Object
    Protected WithEvents WaitTimer As System.Timers.Timer
    ''' <summary>
    ''' Runs on a thread-pool thread. Disposing the timer and setting it to Nothing under the lock
    ''' makes the next criteria change create a fresh timer, and it also stops a change racing with
    ''' the disposal from restarting a dead timer.
    ''' </summary>
    Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
        SyncLock _waitTimerLock
        ' Abort if the timer doesn't exist
        If WaitTimer Is Nothing Then Exit Sub

        WaitTimer.Stop()
        RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
        WaitTimer.Close()
        WaitTimer.Dispose()
        WaitTimer = Nothing
        End SyncLock

        ' The mode is checked again here because the user may have switched to manual search while
        ' the timer was pending.
        If ManualSearch Then
            ' _waitTimer has already been disposed, we're here because we're queued to wait on the UI thread. Don't do anything, the Search button will do it.
        Else
            ' Force the UI thread to call the queries and processing that we want done
            Dispatcher.BeginInvoke(Sub()
                                       RefreshFilter()
                                   End Sub
            )
        End If
    End Sub

    ''' <summary>
    ''' Only "CurrentSite" changes matter; the new site goes into the criteria, which in automatic
    ''' mode triggers a debounced search.
    ''' </summary>
    Private Sub PersistentDataChanged(sender As Object, e As PropertyChangedEventArgs)
        If e.PropertyName = "CurrentSite" Then
            Dim criteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            If criteria IsNot Nothing Then
                criteria.WorkingSite = PersistantData.CurrentSite
            End If
        End If
    End Sub

    ''' <summary>
    ''' A row is shown only if it is a Person whose ID is in foundItems; any other item is hidden.
    ''' </summary>
    Private Function PersonFilter(ByVal obj As Object) As Boolean
        Dim p = TryCast(obj, Person)
        If p Is Nothing Then
            Return False
        Else
            Return foundItems.Rows.Find(p.ID) IsNot Nothing
        End If
    End Function

    ''' <summary>
    ''' Remembers the last applied sort direction between selection changes.
    ''' </summary>
    Dim dir As System.ComponentModel.ListSortDirection
    Private Sub SortBy_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs)
        If PeopleGrid Is Nothing Then Exit Sub
        Dim criteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)

        ' Any SortDirection other than "DESC", including Nothing, sorts ascending.
        dir = System.ComponentModel.ListSortDirection.Ascending
        If criteria IsNot Nothing AndAlso criteria.SortDirection = "DESC" Then
            dir = System.ComponentModel.ListSortDirection.Descending
        End If

        Dim v As System.ComponentModel.ICollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
        If criteria IsNot Nothing AndAlso v IsNot Nothing Then
            v.SortDescriptions.Clear()
            ' SortOn is used as the property path of the sort, so it must name a property of
            ' Person.
            v.SortDescriptions.Add(New System.ComponentModel.SortDescription(criteria.SortOn, dir))
        End If

        Using New WaitCursor
            If v IsNot Nothing Then v.Refresh()
        End Using
    End Sub

    ''' <summary>
    ''' Reloads the People collection from the data layer before rebuilding the ID table, so manual
    ''' searches see current data.
    ''' </summary>
    Public Sub Refresh()
        CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).People.Refresh(False)
        RefreshFilter()
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        Refresh()
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        Dim criteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If criteria IsNot Nothing Then
            criteria.Name = Nothing
            criteria.CardNumber = Nothing
            criteria.PINNumber = Nothing
            criteria.AnyActiveType = Nothing
            criteria.GroupName = Nothing
            criteria.OptionalField = Nothing
            criteria.TodaysVisitsOnly = False
            criteria.SiteName = Nothing
            criteria.AnyEmployeePersonType = False
            criteria.ExpiryStartDate = Nothing
            criteria.ExpiryEndDate = Nothing
            criteria.PersonType = Nothing
            criteria.CustomPersonIdentifier = Nothing  ' Clear search box

            ' Visitors-only users get the visitor filter back after clearing, so their search
            ' stays limited to visitor types.
            If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("ViewVisitorsOnly") Then
                criteria.AnyVisitorPersonType = True
            Else
                criteria.AnyVisitorPersonType = False
            End If

            criteria.SearchPeopleOnly = False

            ' The visit status combo box is reset directly rather than through the criteria.
            VisitStatusFilterComboBox.SelectedIndex = -1

        End If
    End Sub

    ''' <summary>
    ''' Hides non-visitor person types for principals in "ViewVisitorsOnly"; every type is accepted
    ''' when the principal is not a ValvivioPrincipal or lacks that role.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Dim loggedInUser As ValvivioPrincipal = TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If loggedInUser IsNot Nothing Then
            If loggedInUser.IsInRole("ViewVisitorsOnly") Then
                Dim pType As PersonType = CType(e.Item, PersonType)
                If pType.IsVisitor = False Then
                    e.Accepted = False
                    Exit Sub
                End If
            End If
        End If

        e.Accepted = True
    End Sub

End Class
