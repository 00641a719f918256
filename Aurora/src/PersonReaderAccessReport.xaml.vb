' A WPF page that lets the user pick one or more sites, narrow a people list using the shared
' "SearchCriteria" resource, pick exactly one person, and open a modal report viewer for that
' person. A preference on the current principal decides how the people list refreshes. In
' automatic mode it refreshes 400 ms after the last criteria change, through a one-shot timer. In
' manual mode it refreshes only when the Search button is clicked. SearchPeople is the single path
' that fills the people grid. CheckSearchType must run first, because it attaches or detaches the
' criteria change handler that drives the automatic refresh.
Imports Telerik.ReportViewer.Wpf
Imports System.ComponentModel
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data
Imports System.DirectoryServices
Imports System.Threading.Thread
Imports System.Timers
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class PersonReaderAccessReport
  Inherits Page
  Implements INotifyPropertyChanged
  '' Our declared variables
  ''
  ''''''''''''''''''''''''''''''''''''''''''''
  Private IsLoading As Boolean

  ''' <summary>
  ''' Debounce timer: Nothing while no criteria change is pending, created on the first change and
  ''' torn down once it fires.
  ''' </summary>
  Protected WithEvents WaitTimer As Timer
  ''' <summary>
  ''' Guards creating and tearing down WaitTimer, because Elapsed runs on a thread-pool thread while
  ''' FilterPropertyChanged runs on the UI thread.
  ''' </summary>
  Private ReadOnly WaitTimerLock As New Object
  ''' <summary>
  ''' When True, selecting sites and changing criteria do not search, and only SearchButton does.
  ''' </summary>
  Private ManualSearch As Boolean

#Region "Initialize Form"
  ''''''''''''''''''''''''''''''''
  '' Initialize Form
  Public Sub New()
    InitializeComponent()
    ' Runs again in both Loaded handlers, so a changed preference takes effect on reload.
    CheckSearchType()
  End Sub

  Private Sub PersonReaderAccessReport_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
    CheckSearchType()
    SiteGridView.UnselectAll()
    ' In automatic mode, clearing the criteria raises property changes that arm the debounce
    ' timer.
    ClearFilters()
    IncludeSchedule.IsChecked = True
    ShowPhotosCheckBox.IsChecked = False
    RunReportButton.Focus()
  End Sub
#End Region

#Region "GridView Manipulation Events"
  ''''''''''''''''''''''''''''''''''''''''''''''
  '' Management of the Access Report for PersonType
  ''
  ''''''''''''''''''''''''''''''''''''''''''''''
#Region "Site Grid Events"
  ''''''''''''''''
  '' SiteGridView - Selection Changed
  Private Sub SiteGridView_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
    ' Returns early if the people grid has not been created yet.
    If PeopleGridView Is Nothing Then Return
    If Not ManualSearch Then
      SearchPeople()
    End If
  End Sub
#End Region

#Region "Person Grid Events"
  '''''''''''''
  '' Peron Grid Events
  Private Sub PeopleGridView_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles PeopleGridView.Loaded
    CheckSearchType()
    PeopleGridView.UnselectAll()
  End Sub

  Private Sub FilterPropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
    If IsLoading Then Return
    SyncLock WaitTimerLock
    If WaitTimer Is Nothing Then
      ' A 400 ms timer with AutoReset False fires once.
      WaitTimer = New Timer(400)
      AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
      WaitTimer.BeginInit()
      WaitTimer.AutoReset = False
      WaitTimer.Enabled = True
      WaitTimer.EndInit()
    Else
      ' Stopping and restarting resets the countdown, so three changes 100 ms apart cause one
      ' search 400 ms after the last.
      WaitTimer.Stop()
      WaitTimer.Start()
    End If
    End SyncLock
  End Sub

  Private Sub WaitTimerElapsed(ByVal sender As Object, ByVal e As ElapsedEventArgs)
    SyncLock WaitTimerLock
    ' Returns if another call has already torn the timer down.
    If WaitTimer Is Nothing Then Return
    WaitTimer.Stop()
    RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
    WaitTimer.Close()
    WaitTimer.Dispose()
    WaitTimer = Nothing
    End SyncLock
    If Not ManualSearch Then
      ' Runs SearchPeople on the UI thread because it touches the grids, queued asynchronously and
      ' outside the lock.
      Dispatcher.BeginInvoke(Sub() SearchPeople())
    End If
  End Sub
  '
  Private Sub CheckSearchType()
    '' Check for the Admin Setting
    ManualSearch = False
    If CType(CurrentPrincipal, ValvivioPrincipal) IsNot Nothing
      If CType(CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
        ManualSearch = True
      End If
    End If

    '' If personType is not on, then turn on the only one
    Dim personCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
    ' Both branches remove the handler first, so repeated calls leave at most one subscription.
    If ManualSearch Then
      RemoveHandler personCriteria.PropertyChanged, AddressOf FilterPropertyChanged
      SearchButton.Visibility = Visibility.Visible
    Else
      RemoveHandler personCriteria.PropertyChanged, AddressOf FilterPropertyChanged
      AddHandler personCriteria.PropertyChanged, AddressOf FilterPropertyChanged
      SearchButton.Visibility = Visibility.Collapsed
    End If
  End Sub

  Private Sub SearchPeople()
    ' With no site selected, the people grid is emptied instead of queried.
    If SiteGridView.SelectedItems.Count = 0 Then
      PeopleGridView.ItemsSource = Nothing
    Else
      Dim personCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
      If personCriteria Is Nothing Then Return
      Using New WaitCursor
        '' Get the Site ids
        personCriteria.SiteIDs.Clear()
        ' SiteIDs is cleared and then refilled from the current selection, so sites from an
        ' earlier search don't stay in the shared criteria.
        For Each iSite As Site In SiteGridView.SelectedItems
          personCriteria.SiteIDs.Add(iSite.ID)
        Next
        Dim people As List(Of Person) = CreateReport.GetPeople(personCriteria)
        PeopleGridView.ItemsSource = people
      End Using
    End If
  End Sub

  Private Sub ClearSearchButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearSearchButton.Click
    ClearFilters()
  End Sub

  Private Sub SearchButton_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchButton.Click
    SearchPeople()
  End Sub

  Private Sub ClearFilters()
    Dim personCriteria As PersonSearchCriteria = TryCast(FindResource("SearchCriteria"), PersonSearchCriteria)
    If personCriteria Is Nothing Then Return
    personCriteria.ClearSearchCriteria()
    ' Resets the person type as well, which ClearSearchCriteria leaves alone here.
    personCriteria.PersonType = Nothing
  End Sub

  Private Sub PersonType_Filter(ByVal sender As Object, ByVal e As System.Windows.Data.FilterEventArgs)
    Dim kp As ValvivioPrincipal = TryCast(CurrentPrincipal, ValvivioPrincipal)
    ' Principals in the ViewVisitorsOnly role see only visitor person types, and everyone else
    ' sees all of them.
    If kp IsNot Nothing AndAlso kp.IsInRole("ViewVisitorsOnly") Then
      If CType(e.Item, PersonType).IsVisitor = False Then
        e.Accepted = False
        Return
      End If
    End If
    e.Accepted = True
  End Sub

  Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
    ' Checks the connection before permissions, and any one of the four roles is enough to run the
    ' report.
    If Not DAL.DbExtensions.DatabaseState.CanConnect Then
      HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
    ElseIf Not TryCast(CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") AndAlso
      Not TryCast(CurrentPrincipal, ValvivioPrincipal).IsInRole("View-People") AndAlso
      Not TryCast(CurrentPrincipal, ValvivioPrincipal).IsInRole("View-TimeZones") AndAlso
      Not TryCast(CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Groups") Then
      HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
    Else
      Try
        If SiteGridView.SelectedItems.Count = 0 Then
          HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
          Return
        End If
        ' The report covers a single person, so zero or several selected people are both refused.
        If PeopleGridView.SelectedItems.Count <> 1 Then
          HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPerson"), Title)
          Return
        End If

        Dim sites = New List(Of Guid)
        Dim personId As Guid
        Dim person As String = String.Empty
        Dim active As Boolean
        For Each iSite As Site In SiteGridView.SelectedItems
          sites.Add(iSite.ID)
        Next

        ' Only one item can be selected here, so this loop just reads that person's id, name and
        ' active flag.
        For Each iPerson As Person In PeopleGridView.SelectedItems
          personId = iPerson.ID
          person = iPerson.Name
          active = iPerson.IsActive
        Next

        Dim reportWindow As New ValvivioDialogWindow
        reportWindow.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
        ' IsChecked is nullable, and the Loaded handler sets it to True.
        reportWindow.Content = New ReportViewerPage(personId, person, active, sites, IncludeSchedule.IsChecked.Value)
        reportWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
        reportWindow.WindowState = WindowState.Maximized
        ' Blocks until the viewer window closes.
        reportWindow.ShowDialog()
      Catch ex As ValvivioDatabaseConnectionLostException
        ' A connection lost while building the report shows the same message as the upfront check.
        HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
      End Try
    End If
  End Sub

#End Region

#End Region

#Region "INotifyPropertyChanged Implementation"
  ''''''''''''''''''''''''''''
  '' Our INotifyPropertyChanged implementation
  ''
  ''''''''''''''''''''''''''''
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

End Class
