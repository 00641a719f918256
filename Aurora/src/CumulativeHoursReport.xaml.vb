' Collects sites, in and out readers, people and a date range for a cumulative hours report, then
' either opens the report in a maximised viewer dialog or writes it to a CSV file and opens that
' file. Selecting sites loads the matching readers through CreateReport.GetReaders and, in
' automatic mode, refreshes the people list. Edits to the shared "SearchCriteria" resource are
' debounced by a 400 ms one-shot timer before SearchPeople runs on the UI thread.
' ParametersCorrect must run before a report is built, because it both validates the selections
' and fills the StartReport and EndReport fields that the run and export handlers then read.
#Region " Imports "

Imports System.Globalization
Imports System.ComponentModel
Imports System.Text
Imports System.Data
Imports System.Data.SqlClient
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Security
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls.Charting
Imports Telerik.Windows.Data
Imports RadDateTimePicker = Telerik.Windows.Controls.RadDateTimePicker

Imports Valvivio.DAL
Imports System.Runtime.CompilerServices


#End Region ' Imports

Partial Public Class CumulativeHoursReport
    Inherits Page
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set only while Loaded calls ClearFilters, so resetting each criteria field does not start
    ''' the debounce timer and trigger a search for every field.
    ''' </summary>
    Private IsLoading As Boolean

    ''' <summary>
    ''' One-shot debounce timer. It is Nothing when no search is pending, is created by
    ''' FilterPropertyChanged and is disposed and cleared by WaitTimerElapsed.
    ''' </summary>
    Protected WithEvents WaitTimer As System.Timers.Timer
    ''' <summary>
    ''' StartReport and EndReport are written only by ParametersCorrect and hold stale values until
    ''' it succeeds again.
    ''' </summary>
    Private StartReport As DateTime
    Private EndReport As DateTime
    ''' <summary>
    ''' True when the user's preferences enable manual people search. The people list then refreshes
    ''' only through SearchButton, never from selection or criteria changes.
    ''' </summary>
    Private ManualSearch As Boolean

    Public Sub New()
        InitializeComponent()

        ' A new CultureInfo built from the current culture's name gives each picker its own
        ' writable culture, so the 12-hour pattern with seconds applies only to that picker and
        ' not to the thread's culture.
        DirectCast(FromTime, RadDateTimePicker).Culture = New CultureInfo(Thread.CurrentThread.CurrentCulture.ToString)
        DirectCast(FromTime, RadDateTimePicker).Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"
        DirectCast(ToTime, RadDateTimePicker).Culture = New CultureInfo(Thread.CurrentThread.CurrentCulture.ToString)
        DirectCast(ToTime, RadDateTimePicker).Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

        ' Called again in Loaded, so the preference is re-read each time the page is loaded and
        ' the handler wiring follows any change.
        CheckSearchType()
    End Sub

    Private Sub CumulativeHoursReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        CheckSearchType()


        ReportTabControl.SelectedIndex = 0

        'Select all sites in gridview         
        SiteGridView.UnselectAll()
        ' Clearing the selection before selecting every site makes the selection really change, so
        ' SiteGridView_SelectionChanged runs and reloads the readers, and in automatic mode the
        ' people too.
        SiteGridView.SelectAll()
        IsLoading = True
        ClearFilters()
        IsLoading = False
        ' Refreshing the view reapplies PersonType_Filter, so the person type list matches the
        ' current user's roles.
        CType(sender.FindResource("FilteredPersonTypeCVS"), CollectionViewSource).View.Refresh()

        'filtering for each report so lets just reset every time
        ShowPhotosCheckBox.IsChecked = False
        ' Checking the radio button only raises Checked when it was unchecked, so the explicit
        ' ResetReportDates call below also covers a button that was already checked.
        DateRangeRadioButton.IsChecked = True

        ResetReportDates()
        ' In automatic mode this searches with the criteria just cleared, even if the selection
        ' change above has already searched.
        If Not ManualSearch Then
            SearchPeople()
        End If
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' Dependent grids are emptied first, so readers or people from an earlier site selection can
    ''' never stay selected for a different set of sites.
    ''' </summary>
    Private Sub SiteGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        'When the user selects a site, we get the readers that are associated. 
        ReaderInGridView.ItemsSource = Nothing
        ReaderOutGridView.ItemsSource = Nothing
        ' PeopleGridView is tested for Nothing because this handler can run while that field is
        ' still unset.
        If PeopleGridView IsNot Nothing Then PeopleGridView.ItemsSource = Nothing

        ' With no site selected, the reader and people grids are left empty.
        If SiteGridView.SelectedItems.Count = 0 Then
            Exit Sub
        End If

        Using New WaitCursor

            Dim SelectedSites As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                SelectedSites.Add(Site.ID)
            Next

            ' One table holds the readers of all selected sites. Rows with Direction 0 go to the
            ' in grid and rows with Direction 1 go to the out grid. DataTable.Select returns
            ' DataRow arrays, which is why the run and export handlers cast the selected readers
            ' to DataRow.
            Dim SelectedReaders As DataTable = CreateReport.GetReaders("CumulativeHoursReport", SelectedSites)
            ReaderInGridView.ItemsSource = SelectedReaders.Select("Direction = 0")
            ReaderOutGridView.ItemsSource = SelectedReaders.Select("Direction = 1")

        End Using

        If PeopleGridView Is Nothing Then
            Exit Sub
        End If

        ' Manual mode leaves the people list empty until SearchButton is pressed.
        If Not ManualSearch Then
            SearchPeople()
        End If

    End Sub

#Region " Filtering "

    ''' <summary>
    ''' Decides between automatic and manual people search. The handler is always removed before it
    ''' is added, so repeated calls from the constructor and every Loaded attach it at most once,
    ''' and manual mode detaches it entirely.
    ''' </summary>
    Private Sub CheckSearchType()
        ManualSearch = False
        If Thread.CurrentPrincipal IsNot Nothing Then
            ' The current principal must be a ValvivioPrincipal here, or DirectCast throws.
            If DirectCast(Thread.CurrentPrincipal, ValvivioPrincipal).Preferences.EnableManualPeopleSearch Then
                ManualSearch = True
            End If
        End If

        Dim CriteriaObject As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If ManualSearch Then
            RemoveHandler CriteriaObject.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Visible
        Else
            RemoveHandler CriteriaObject.PropertyChanged, AddressOf FilterPropertyChanged
            AddHandler CriteriaObject.PropertyChanged, AddressOf FilterPropertyChanged
            SearchButton.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub FilterPropertyChanged(sender As System.Object, e As System.ComponentModel.PropertyChangedEventArgs)
        'this is called every time a search criteria is changed on the form. If a timer is already running, we restart the timer. Therefore
        'we can filter on every change to each field and the performance isn't hit because the timer holds off on executing the search

        'The only time the timer isn't started is when the form is loading (or reloading). Otherwise the search gets executed numerous 
        'times effectively slowing the form down.
        If IsLoading Then Exit Sub

        ' The first change creates a timer with AutoReset False, so it fires once. Each later
        ' change within 400 ms restarts the countdown. For example, changes at 0, 300 and 600 ms
        ' lead to a single search at about 1000 ms.
        If WaitTimer Is Nothing Then
            WaitTimer = New System.Timers.Timer(400)
            AddHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed
            ' Setting Enabled to True between BeginInit and EndInit is what starts the countdown.
            WaitTimer.BeginInit()
            WaitTimer.AutoReset = False
            WaitTimer.Enabled = True
            WaitTimer.EndInit()
        Else
            WaitTimer.Stop()
            WaitTimer.Start()
        End If

    End Sub

    ''' <summary>
    ''' Elapsed runs on a thread-pool thread, so the work is sent to the UI thread. There the timer
    ''' is disposed and set to Nothing so the next change builds a fresh one, and the search runs
    ''' there because it touches the grids.
    ''' </summary>
    Private Sub WaitTimerElapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Me.Dispatcher.BeginInvoke(
            Sub()
                ' Guards against a callback arriving after the timer has already been cleared.
                If WaitTimer Is Nothing Then Exit Sub
                WaitTimer.Stop()

                RemoveHandler WaitTimer.Elapsed, AddressOf WaitTimerElapsed

                WaitTimer.Close()
                WaitTimer.Dispose()
                WaitTimer = Nothing

                ' The timer is disposed in either mode, but no search runs if manual search is now
                ' active.
                If ManualSearch Then Exit Sub

                SearchPeople()
            End Sub)

    End Sub

    ''' <summary>
    ''' Copies the selected site IDs into the shared criteria and queries people with them. The ID
    ''' list is cleared first so deselected sites do not stay in the query. Assigning new results
    ''' replaces the grid's items, so earlier people selections are lost.
    ''' </summary>
    Private Sub SearchPeople()

        If SiteGridView.SelectedItems.Count = 0 Then
            ' With no sites selected, the people list is emptied instead of searching every site.
            PeopleGridView.ItemsSource = Nothing
        Else

            Dim SearchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
            If SearchCriteria Is Nothing Then Exit Sub

            Using New WaitCursor

                SearchCriteria.SiteIDs.Clear()
                For Each Site As Site In SiteGridView.SelectedItems
                    SearchCriteria.SiteIDs.Add(Site.ID)
                Next

                Dim Results As List(Of Person) = CreateReport.GetReportPeople(SearchCriteria)
                PeopleGridView.ItemsSource = Results
            End Using
        End If
    End Sub

    Private Sub ClearSearchButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearSearchButton.Click
        ClearFilters()
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        SearchPeople()
    End Sub

    ''' <summary>
    ''' Resets the shared criteria object. In automatic mode, any PropertyChanged raised by these
    ''' resets schedules a debounced search unless IsLoading is set.
    ''' </summary>
    Private Sub ClearFilters()
        Dim SearchCriteria As PersonSearchCriteria = TryCast(Me.FindResource("SearchCriteria"), PersonSearchCriteria)
        If SearchCriteria Is Nothing Then Exit Sub
        SearchCriteria.ClearSearchCriteria()

        ' Person type is cleared on top of ClearSearchCriteria, so no type restriction is left.
        SearchCriteria.PersonType = Nothing

    End Sub

    ''' <summary>
    ''' Users in the ViewVisitorsOnly role see only person types marked as visitors. Every other
    ''' user, including one whose principal is not a ValvivioPrincipal, sees all types. e.Item must
    ''' be a PersonType.
    ''' </summary>
    Private Sub PersonType_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Dim CurrentUser As ValvivioPrincipal = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal)
        If CurrentUser IsNot Nothing Then
            If CurrentUser.IsInRole("ViewVisitorsOnly") Then
                If Not DirectCast(e.Item, PersonType).IsVisitor Then
                    e.Accepted = False
                    Exit Sub
                End If
            End If
        End If
        e.Accepted = True
    End Sub

#End Region ' Filtering

    ''' <summary>
    ''' Each date mode starts from the same defaults: one day, today, from 00:00:00 to 23:59:59.
    ''' </summary>
    Private Sub DateRangeRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles DateRangeRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub OneDayRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles OneDayRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub LastDaysRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles LastDaysRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub DayPicker_TextChanged(sender As Object, e As TextChangedEventArgs) Handles DayPicker.TextChanged
        'This procedure makes sure that only Numerals are entered in the control
        Dim NumberString As New StringBuilder
        ' The caret position is kept so it can be restored after the non-digits are removed.
        Dim CaretLocation As Integer = DayPicker.SelectionStart

        For Each TextCharacter As Char In DayPicker.Text
            If Char.IsDigit(TextCharacter) Then
                NumberString.Append(TextCharacter)
            Else
                ' A removed character that sits before the original caret moves the caret one
                ' place left. For example, "1a2" with the caret at 3 gives "12" with the caret at
                ' 2. Setting Text raises this event again, but that second pass finds only digits
                ' and changes nothing.
                If DayPicker.SelectionStart > NumberString.Length Then CaretLocation -= 1
            End If
        Next

        If NumberString.ToString <> DayPicker.Text Then
            DayPicker.Text = NumberString.ToString
            DayPicker.SelectionStart = CaretLocation
        End If

    End Sub

    ''' <summary>
    ''' Returns early while any date control is still Nothing, which lets the radio button Checked
    ''' handlers call this before every control exists.
    ''' </summary>
    Private Sub ResetReportDates()
        If DayPicker Is Nothing OrElse FromDateTime Is Nothing OrElse ToDateTime Is Nothing OrElse FromTime Is Nothing OrElse ToTime Is Nothing Then Exit Sub

        FromDateTime.IsEnabled = True
        ToDateTime.IsEnabled = True

        ' The Integer 1 is converted to the text "1". DateTime.Parse of a time-only string yields
        ' today's date with that time, and the pickers use its time part.
        DayPicker.Text = 1
        FromDateTime.SelectedValue = Now()
        ToDateTime.SelectedValue = Now()

        DirectCast(FromTime, RadDateTimePicker).SelectedValue = DateTime.Parse("00:00:00")
        DirectCast(ToTime, RadDateTimePicker).SelectedValue = DateTime.Parse("23:59:59")
    End Sub

    ''' <summary>
    ''' ParametersCorrect must succeed first, because it sets StartReport and EndReport. IDs of in
    ''' and out readers are gathered into one list, aInReaders, for the viewer, while their names
    ''' stay separate for the settings text.
    ''' </summary>
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        Try
            If Not ParametersCorrect() Then Exit Sub

            Dim aSites As New List(Of Guid)
            Dim sSites As New List(Of String)
            For Each Site As Site In SiteGridView.SelectedItems
                aSites.Add(Site.ID)
                sSites.Add(Site.Name)
            Next

            Dim aPeople As New List(Of Guid)
            Dim sPeople As New List(Of String)
            Dim CurrentPerson As Person
            For Each CurrentPerson In PeopleGridView.SelectedItems
                ' A person can appear more than once in the selection, so IDs are de-duplicated,
                ' and each name is listed only once.
                If Not aPeople.Contains(CurrentPerson.ID) Then
                    aPeople.Add(CurrentPerson.ID)
                    sPeople.Add(CurrentPerson.Name)
                End If
            Next

            Dim aInReaders As New List(Of Guid)
            Dim sInReaders As New List(Of String)
            Dim sOutReaders As New List(Of String)
            For Each CurrentReader As DataRow In ReaderInGridView.SelectedItems
                aInReaders.Add(CurrentReader("ID"))
                sInReaders.Add(CurrentReader("Name"))
            Next
            For Each CurrentReader As DataRow In ReaderOutGridView.SelectedItems
                aInReaders.Add(CurrentReader("ID"))
                sOutReaders.Add(CurrentReader("Name"))
            Next

            Dim sReportSettings As New StringBuilder
            ' IsChecked is a nullable Boolean, so the settings text is built only when it is
            ' explicitly True.
            If IncludeReportSettingsCheckBox.IsChecked IsNot Nothing AndAlso CBool(IncludeReportSettingsCheckBox.IsChecked) Then
                sReportSettings.AppendLine($"{Utils.GetResource("Sites")}: {String.Join(", ", sSites)}")
                ' The dates are formatted with the current culture's default date and time format.
                sReportSettings.AppendLine($"{Utils.GetResource("DateRange")}: {StartReport} {Utils.GetResource("To1").ToLower} {EndReport}")
                sReportSettings.AppendLine($"{Utils.GetResource("SelectedPeople")}: {String.Join(", ", sPeople)}")

                sReportSettings.AppendLine($"{Utils.GetResource("SelectedReaders")} ({ResourceTools.LocalizationExtension.GetResource("DirectionIn", Nothing)}): {String.Join(", ", sInReaders)}")
                sReportSettings.AppendLine($"{Utils.GetResource("SelectedReaders")} ({ResourceTools.LocalizationExtension.GetResource("DirectionOut", Nothing)}): {String.Join(", ", sOutReaders)}")
            End If
            Dim sReportSettingsString As String = sReportSettings.ToString()

            Dim Window As New ValvivioDialogWindow
            Window.Title = ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)
            Window.Content = New ReportViewerPage(aSites, aPeople, aInReaders, StartReport, EndReport, IncludeReportSettingsCheckBox.IsChecked, sReportSettingsString)
            Window.WindowStartupLocation = WindowStartupLocation.CenterOwner
            Window.WindowState = WindowState.Maximized
            Window.ShowDialog()

        Catch Dex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End Try

    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, after showing its message. On success,
    ''' StartReport and EndReport hold the range for the chosen date mode.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean
        'Are all the parameters entered correctly?

        If Not DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        If Not ValvivioPrincipal.IsInAnyRole("CanRunReports", "View-People") Then
            'M1.6 - Z13 - 3
            HelperFunctions.DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return False
        End If

        If SiteGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Return False
        End If

        If PeopleGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPeople"), Title)
            Return False
        End If

        If ReaderInGridView.SelectedItems.Count = 0 OrElse ReaderOutGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectInAndOutReader", Nothing), Title)
            Return False
        End If

        ' Only sites and readers count towards the limit, not people. For example, 10 sites plus
        ' 1000 in readers plus 991 out readers gives 2001, which is rejected.
        Dim SelectionCount As Integer = SiteGridView.SelectedItems.Count + ReaderInGridView.SelectedItems.Count + ReaderOutGridView.SelectedItems.Count
        If SelectionCount > 2000 Then
            HelperFunctions.DisplayErrorMessage(String.Format(CStr(ResourceTools.LocalizationExtension.GetResource("ReportParametersWarning", Nothing)), SelectionCount), Title)
            Return False
        End If

        ' Each Case compares a nullable IsChecked with True, so a Nothing value never matches. If
        ' no mode is checked, the function returns False without a message.
        Select Case True

            Case DateRangeRadioButton.IsChecked

                If FromDateTime.SelectedDate Is Nothing OrElse ToDateTime.SelectedDate Is Nothing OrElse
                        DirectCast(FromTime, RadDateTimePicker).SelectedTime Is Nothing OrElse
                        DirectCast(ToTime, RadDateTimePicker).SelectedTime Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                    Return False
                End If

                ' In the date range mode, each end of the range joins its own picker's date with
                ' its own time.
                StartReport = New Date(
                    FromDateTime.SelectedDate.Value.Year,
                    FromDateTime.SelectedDate.Value.Month,
                    FromDateTime.SelectedDate.Value.Day,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Seconds)

                EndReport = New Date(
                    ToDateTime.SelectedDate.Value.Year,
                    ToDateTime.SelectedDate.Value.Month,
                    ToDateTime.SelectedDate.Value.Day,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Seconds)

            Case LastDaysRadioButton.IsChecked

                If DayPicker.Text.ToString.Length = 0 Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
                    Return False
                End If

                If DirectCast(FromTime, RadDateTimePicker).SelectedTime Is Nothing OrElse
                        DirectCast(ToTime, RadDateTimePicker).SelectedTime Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                    Return False
                End If

                Dim days As Integer
                ' TryParse rejects digit strings too large for Integer. The upper bound keeps
                ' Now.AddDays(-days) from going below DateTime.MinValue. Zero days gives a range
                ' from today at the From time to today at the To time.
                If Not Integer.TryParse(DayPicker.Text, days) OrElse days > (Now - DateTime.MinValue).TotalDays Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
                    Return False
                End If
                ' For example, 7 days runs from seven days ago at the From time to today at the To
                ' time.
                Dim TempDate As Date = Now.AddDays(-days)

                StartReport = New Date(
                    TempDate.Year,
                    TempDate.Month,
                    TempDate.Day,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Seconds)
                EndReport = New Date(
                    System.DateTime.Now.Year,
                    System.DateTime.Now.Month,
                    System.DateTime.Now.Day,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Seconds)

            Case OneDayRadioButton.IsChecked

                If FromDateTime.SelectedDate Is Nothing OrElse ToDateTime.SelectedDate Is Nothing OrElse
                        DirectCast(FromTime, RadDateTimePicker).SelectedTime Is Nothing OrElse
                        DirectCast(ToTime, RadDateTimePicker).SelectedTime Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(ResourceTools.LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                    Return False
                End If

                ' The one-day mode uses FromDateTime's date for both ends. ToDateTime must still
                ' be set, but its date is ignored.
                StartReport = New Date(
                    FromDateTime.SelectedDate.Value.Year,
                    FromDateTime.SelectedDate.Value.Month,
                    FromDateTime.SelectedDate.Value.Day,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(FromTime, RadDateTimePicker).SelectedTime.Value.Seconds)

                EndReport = New Date(
                    FromDateTime.SelectedDate.Value.Year,
                    FromDateTime.SelectedDate.Value.Month,
                    FromDateTime.SelectedDate.Value.Day,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Hours,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Minutes,
                    DirectCast(ToTime, RadDateTimePicker).SelectedTime.Value.Seconds)

            Case Else
                Return False

        End Select

        ' For example, one day with a From time of 18:00 and a To time of 08:00 puts the start
        ' after the end and is rejected.
        If StartReport > EndReport Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
            Return False
        End If

        Return True

    End Function

#Region " CSV Export "

    ''' <summary>
    ''' Validation runs before the outer Try, so only failures from building the lists and querying
    ''' the report are caught as a lost connection.
    ''' </summary>
    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click

        If Not ParametersCorrect() Then Exit Sub

        Try

            Dim aSites As New List(Of Guid)
            For Each Site As Site In SiteGridView.SelectedItems
                aSites.Add(Site.ID)
            Next

            Dim aPeople As New List(Of Guid)
            For Each CurrentPerson As Person In PeopleGridView.SelectedItems
                If Not aPeople.Contains(CurrentPerson.ID) Then aPeople.Add(CurrentPerson.ID)
            Next

            ' Reader IDs from both direction grids are merged into one list, as in the viewer
            ' path.
            Dim aReaders As New List(Of Guid)
            For Each CurrentReader As DataRow In ReaderInGridView.SelectedItems
                aReaders.Add(CurrentReader("ID"))
            Next
            For Each CurrentReader As DataRow In ReaderOutGridView.SelectedItems
                aReaders.Add(CurrentReader("ID"))
            Next

            Dim ReportDataSet As DataSet = CreateReport.CumulativeHours(aSites, aPeople, aReaders, StartReport, EndReport)
            ' If no data set comes back, the export stops without a message.
            If ReportDataSet Is Nothing Then Exit Sub

            ' File and directory errors are reported here as export errors, separately from the
            ' database connection error handled by the outer Try.
            Try
                'we export this to My Documents\{ReportTitle}\ {ReportTitle} {From} {StartReport.ToString("yyyy-MM-dd")} {To} {EndReport.ToString("yyyy-MM-dd")}.csv 

                Dim DirectoryName As String = $"{Environment.GetFolderPath(Environment.SpecialFolder.Personal)}\{Title}\"
                If Not IO.Directory.Exists(DirectoryName) Then
                    IO.Directory.CreateDirectory(DirectoryName)
                End If
                ' DirectoryName already ends with a backslash, so the file name starts with a
                ' space followed by the title. Only the date part of each end is used, so
                ' exporting the same dates again overwrites the earlier file.
                Dim FileName As String = $"{DirectoryName} {Title} {ResourceTools.LocalizationExtension.GetResource("From", Nothing).ToLower} {StartReport.ToString("yyyy-MM-dd")} {ResourceTools.LocalizationExtension.GetResource("To1", Nothing).ToLower} {EndReport.ToString("yyyy-MM-dd")}.csv"

                ' StreamWriter overwrites any existing file at this path, and the Using block
                ' closes the file before it is opened below.
                Using sw As New IO.StreamWriter(FileName)
                    DataTableWriter.WriteDataTable(ReportDataSet.Tables("CumulativeHours"), sw, True)
                End Using

                ' Opens the CSV with the program that the system associates with that file type.
                Process.Start(FileName)

            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessage(ResourceTools.LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing), Title, ex)
            End Try

        Catch Dex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End Try

    End Sub

#End Region ' CSV Export

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#End Region ' INotifyPropertyChanged

End Class
