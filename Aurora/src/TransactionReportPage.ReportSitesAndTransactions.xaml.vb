' Binds a transaction report's filters to the page's controls: the report picker, the site,
' transaction and common optional field grids, and the date and day-count inputs. Each grid's
' SelectionChanged handler turns the selection delta into filters added to or removed from
' CurrentReport. Each matching Update...GridView method does the reverse and rebuilds the
' selection from the report. While it runs it raises an Updating... flag, so its own selection
' changes don't echo back into the filters. Selecting sites loads the devices for all selected
' sites into the device grids, and switching reports asks ConfirmExit before leaving a previously
' accepted report.
Imports System.ComponentModel
Imports System.DirectoryServices.AccountManagement
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data

Partial Public Class TransactionReportPage
    Inherits System.Windows.Controls.Page

#Region "Properties"
    ''' <summary>
    ''' Read only in the Loaded handler; while False and the database can be reached, each load
    ''' calls AddReport.
    ''' </summary>
    Private ExistingReport As Boolean = False
    ''' <summary>
    ''' Rows are keyed by a Guid ID column, which the constructor makes the primary key.
    ''' </summary>
    Private FoundPeople As New DataTable
    ''' <summary>
    ''' Index of the last report whose selection was accepted, or -1 when none has been. It is used
    ''' to revert a cancelled switch, and DayPicker_TextChanged only acts while it equals the
    ''' picker's current index.
    ''' </summary>
    Private PreviousReportIndex As Integer = -1
#End Region

#Region "Outside Variables"
    ''' <summary>
    ''' Keys are the sort field names and values are their localized captions; both people sort
    ''' combo boxes bind to this one dictionary.
    ''' </summary>
    Private ReadOnly SortOptions As New Dictionary(Of String, String)
#End Region

#Region "Controls"
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Any exception during construction is logged and shown as the localized LoadError message
    ''' instead of being thrown to the caller.
    ''' </summary>
    Public Sub New()
        Try
            ' This call is required by the designer.
            InitializeComponent()

            ' Add any initialization after the InitializeComponent() call.
            FromTime.Culture = New Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString)
            ' Each time picker gets its own CultureInfo built from the current culture's name, so
            ' setting a 12-hour pattern with seconds here changes only that picker, not the
            ' thread's culture.
            FromTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"
            ToTime.Culture = New Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString)
            ToTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

            ' Making ID the primary key lets rows be found by Guid and rejects a second row with
            ' the same ID.
            Dim idCol As DataColumn = FoundPeople.Columns.Add("ID", GetType(Guid))
            FoundPeople.PrimaryKey = New DataColumn() {idCol}
            SortOptions.Add("GivenName", CStr(ResourceTools.LocalizationExtension.GetResource("GivenName", Nothing)))
            SortOptions.Add("Surname", CStr(ResourceTools.LocalizationExtension.GetResource("Surname", Nothing)))
            SortOptions.Add("Type", CStr(ResourceTools.LocalizationExtension.GetResource("Type", Nothing)))

            PeopleSortComboBox.ItemsSource = SortOptions
            SelectedPeopleSortComboBox.ItemsSource = SortOptions

            ' Index 1 is the second entry added, Surname, as long as the dictionary enumerates in
            ' insertion order.
            PeopleSortComboBox.SelectedIndex = 1
            SelectedPeopleSortComboBox.SelectedIndex = 1
            ' The filter is attached only if the grid already has an ItemsSource at this point;
            ' otherwise GetDefaultView returns Nothing and no filter is set.
            Dim peopleView = CollectionViewSource.GetDefaultView(PeopleGrid.ItemsSource)
            If peopleView IsNot Nothing Then peopleView.Filter = AddressOf PersonFilter
            CheckSearchType()
        Catch ex As Exception
            Dim message = CStr(ResourceTools.LocalizationExtension.GetResource("LoadError", Nothing))
            ' The log entry is the page name, the full exception text and the stack trace, each on
            ' its own line.
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Transaction Report", Environment.NewLine, ex.ToString, ex.StackTrace))
            HelperFunctions.DisplayErrorMessage(message, Title)
        End Try
    End Sub
#End Region

#Region "Events"
    ''' <summary>
    ''' Runs on every load of the page. Resetting PreviousReportIndex to -1 means the next report
    ''' selection is accepted without asking ConfirmExit.
    ''' </summary>
    Private Sub TransactionReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        PreviousReportIndex = -1
        CheckSearchType()
        CollectionViewSource.GetDefaultView(ReportComboBox.ItemsSource)?.Refresh()

        ' A new report is created only when the database can be reached and ExistingReport is
        ' False.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso Not ExistingReport Then
            AddReport()
        End If

        CredentialGridView.ItemsSource = Nothing

        ' The list of transaction types is built once, with one TransTypes per enum value, and
        ' reused on later loads.
        If TransactionTypes Is Nothing Then
            TransactionTypes = New List(Of TransTypes)
            For Each value As Enums.TransactionType In [Enum].GetValues(GetType(Enums.TransactionType))
                TransactionTypes.Add(New TransTypes(value))
            Next
        End If
        TransactionGridView.ItemsSource = TransactionTypes

        QuickActionComboBox.SelectedIndex = 0
        RunReportButton.Focus()

        ' UpdateTarget re-reads each bound source so the date mode radio buttons reflect the
        ' current report. The Nothing checks cover a button with no binding on IsChecked.
        If DateRangeRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty) IsNot Nothing Then
            DateRangeRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateTarget()
        End If

        If LastDaysRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty) IsNot Nothing Then
            LastDaysRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateTarget()
        End If

        If OneDayRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty) IsNot Nothing Then
            OneDayRadioButton.GetBindingExpression(ToggleButton.IsCheckedProperty).UpdateTarget()
        End If

        ' Hooks navigation so that NavigationService_Navigating can act when the user leaves the
        ' page.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

    End Sub

    Private Sub ReportComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from child selectors, so only events raised by the report
        ' picker itself are handled.
        If Equals(e.OriginalSource, ReportComboBox) Then
            If PreviousReportIndex <> ReportComboBox.SelectedIndex Then
                ' Example: the user is on index 0 and picks 2, then declines ConfirmExit.
                ' SelectedIndex goes back to 0, and the re-raised event finds 0 equal to
                ' PreviousReportIndex and does nothing.
                If PreviousReportIndex >= 0 AndAlso PreviousReportIndex < ReportComboBox.Items.Count AndAlso Not ConfirmExit() Then
                    ReportComboBox.SelectedIndex = PreviousReportIndex
                Else
                    If ReportComboBox.SelectedItem IsNot Nothing Then
                        CurrentReport = CType(ReportComboBox.SelectedItem, TransactionReport)
                        ' The UI is cleared and refreshed only once the page is loaded.
                        If CurrentReport IsNot Nothing AndAlso IsLoaded Then
                            ClearPeopleFilter()
                            ClearCredentialsFilter()
                            UpdateUI()
                        End If
                    End If
                    ' Recorded even when nothing is selected, in which case it becomes -1.
                    PreviousReportIndex = ReportComboBox.SelectedIndex
                End If
            End If
            e.Handled = True
        End If
    End Sub

    Private Sub CommonOptionalFieldsGridView_DataLoaded(sender As Object, e As EventArgs)
        If CurrentReport Is Nothing Then Return
        UpdateCommonOptionalFieldsGridView()
    End Sub

    ''' <summary>
    ''' Skipped while UpdatingCommonOptionalFields is set, so the selection that
    ''' UpdateCommonOptionalFieldsGridView makes doesn't create or remove filters again.
    ''' </summary>
    Private Sub CommonOptionalFieldsGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs)
        If CurrentReport Is Nothing Then Return
        If CurrentReport.IncludedCommonOptionalFields Is Nothing Then Return

        If UpdatingCommonOptionalFields Then Return

        For Each [Option] As OptionalField In e.RemovedItems
            ' A filter matches an optional field when its Filter_ID equals the field's ID.
            Dim Filter = CurrentReport.IncludedCommonOptionalFields.ToList.Find(Function(x) x.Filter_ID = [Option].ID)
            If Filter IsNot Nothing Then CurrentReport.IncludedCommonOptionalFields.Remove(Filter)
        Next

        For Each [Option] As OptionalField In e.AddedItems
            Dim FilterIndex = CurrentReport.IncludedCommonOptionalFields.ToList.FindIndex(Function(x) x.Filter_ID = [Option].ID)
            If FilterIndex = -1 Then
                Try
                    ' If Create rejects the field with an ArgumentException, its message is shown
                    ' and the row is deselected so the grid keeps matching the report. That
                    ' deselection re-enters this handler, which finds no filter to remove.
                    CurrentReport.IncludedCommonOptionalFields.Create([Option].ID, Enums.ReportFilterType.CommonOptionalField)
                Catch ex As ArgumentException
                    HelperFunctions.DisplayErrorMessage(ex.Message, Title)
                    CommonOptionalFieldsGridView.SelectedItems.Remove([Option])
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' UnselectAll runs first, so a report with no optional field filters ends with nothing
    ''' selected.
    ''' </summary>
    Private Sub UpdateCommonOptionalFieldsGridView()
        If CommonOptionalFieldsGridView Is Nothing Then Return

        UpdatingCommonOptionalFields = True

        CommonOptionalFieldsGridView.UnselectAll()

        If CurrentReport.IncludedCommonOptionalFields.Count > 0 Then
            For Each item As OptionalField In CommonOptionalFieldsGridView.Items
                Dim FilterIndex = CurrentReport.IncludedCommonOptionalFields.ToList.FindIndex(Function(x) x.Filter_ID = item.ID)
                If FilterIndex > -1 Then
                    CommonOptionalFieldsGridView.SelectedItems.Add(item)
                End If
            Next
        End If

        UpdatingCommonOptionalFields = False
    End Sub

    Private Sub SiteGridView_DataLoaded(sender As Object, e As EventArgs)
        If CurrentReport Is Nothing Then Return
        UpdateSiteGridView()
    End Sub

    ''' <summary>
    ''' Here the Updating flag skips only the filter edits; device loading below still runs, so
    ''' UpdateSiteGridView also refreshes the device grids.
    ''' </summary>
    Private Sub SiteGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs)
        If CurrentReport Is Nothing Then Return
        If CurrentReport.SiteFilters Is Nothing Then Return

        If Not UpdatingSites Then
            For Each Site As Site In e.RemovedItems
                Dim Filter = CurrentReport.SiteFilters.ToList.Find(Function(x) x.Filter_ID = Site.ID)
                If Filter IsNot Nothing Then CurrentReport.SiteFilters.Remove(Filter)
            Next

            For Each Site As Site In e.AddedItems
                Dim Filter = CurrentReport.SiteFilters.ToList.Find(Function(x) x.Filter_ID = Site.ID)
                If Filter Is Nothing Then CurrentReport.SiteFilters.Create(Site.ID, Enums.ReportFilterType.Site)
            Next
        End If

        ' With no site filters, the device grids keep whatever they showed before.
        If CurrentReport.SiteFilters.Count = 0 Then Return

        Using New WaitCursor
            Dim selectedSiteIDs As New List(Of Guid)
            For Each filter As TransactionReportFilter In CurrentReport.SiteFilters
                selectedSiteIDs.Add(filter.Filter_ID)
            Next

            ' A single call returns one DataSet holding a named table for each device kind across
            ' all selected sites.
            Dim ds As DataSet = TransactionReport.GetDevices(selectedSiteIDs)
            ' Each grid's source is set to Nothing before the new table is bound, so the old rows
            ' and columns are dropped first.
            PanelGridView.ItemsSource = Nothing
            PanelGridView.ItemsSource = ds.Tables("Panel")

            DoorGridView.ItemsSource = Nothing
            DoorGridView.ItemsSource = ds.Tables("Door")

            DoorReaders = New DataTable
            DoorReaders = ds.Tables("DoorReaders")

            EPlexDoorGridView.ItemsSource = Nothing
            EPlexDoorGridView.ItemsSource = ds.Tables("EplexDoor")

            BestDoorGridView.ItemsSource = Nothing
            BestDoorGridView.ItemsSource = ds.Tables("BestDoor")

            AuxiliaryOutputGridView.ItemsSource = Nothing
            AuxiliaryOutputGridView.ItemsSource = ds.Tables("AuxiliaryOutput")

            InputGridView.ItemsSource = Nothing
            InputGridView.ItemsSource = ds.Tables("Input")

            IOCBGridView.ItemsSource = Nothing
            IOCBGridView.ItemsSource = ds.Tables("IOCB")

            FloorGridView.ItemsSource = Nothing
            FloorGridView.ItemsSource = ds.Tables("Floor")

            ElevatorCabsGridView.ItemsSource = Nothing
            ElevatorCabsGridView.ItemsSource = ds.Tables("ElevatorCabs")

            PartitionGridView.ItemsSource = Nothing
            PartitionGridView.ItemsSource = ds.Tables("Partition")

            AreaGridView.ItemsSource = Nothing
            AreaGridView.ItemsSource = ds.Tables("Area")

            ZoneGridView.ItemsSource = Nothing
            ZoneGridView.ItemsSource = ds.Tables("Zone")

            ScheduleGridView.ItemsSource = Nothing
            ScheduleGridView.ItemsSource = ds.Tables("Schedule")
        End Using
    End Sub

    ''' <summary>
    ''' Same pattern as the optional field sync: clear the selection, then select each site whose ID
    ''' has a filter, all with UpdatingSites raised.
    ''' </summary>
    Private Sub UpdateSiteGridView()
        If SiteGridView Is Nothing Then Return

        UpdatingSites = True

        SiteGridView.UnselectAll()

        If CurrentReport.SiteFilters.Count > 0 Then
            For Each item As Site In SiteGridView.Items
                Dim FilterIndex = CurrentReport.SiteFilters.ToList.FindIndex(Function(x) x.Filter_ID = item.ID)
                If FilterIndex > -1 Then
                    SiteGridView.SelectedItems.Add(item)
                End If
            Next
        End If

        UpdatingSites = False
    End Sub

    ''' <summary>
    ''' In one-day mode a visible end date is kept equal to the start date.
    ''' </summary>
    Private Sub FromDateTime_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' If a single day is selected, then the begin and ending dates should be the same
        If OneDayRadioButton.IsChecked AndAlso ToDateTime IsNot Nothing Then
            If ToDateTime.Visibility = Visibility.Visible Then
                ToDateTime.SelectedValue = FromDateTime.SelectedValue
            End If
        End If
    End Sub

    ''' <summary>
    ''' Keeps only digits and moves the caret back once for each removed character that was before
    ''' it. Example: "1a2" with the caret at 3 becomes "12" with the caret at 2. Setting Text
    ''' re-enters this handler, which then finds only digits.
    ''' </summary>
    Private Sub DayPicker_TextChanged(sender As Object, e As TextChangedEventArgs)
        If Not IsInitialized Then Return
        ' Acts only while the report selection is settled, so text that is set while switching
        ' reports doesn't move the dates.
        If PreviousReportIndex = ReportComboBox.SelectedIndex Then
            If LastDaysRadioButton.IsChecked.GetValueOrDefault Then
                Dim BeforeText As New StringBuilder
                Dim BeforeCursor = DayPicker.SelectionStart
                For Each TextLetter In DayPicker.Text
                    If Char.IsDigit(TextLetter) Then
                        BeforeText.Append(TextLetter)
                    Else
                        If DayPicker.SelectionStart > BeforeText.Length Then
                            BeforeCursor -= 1
                        End If
                    End If
                Next
                If BeforeText.ToString <> DayPicker.Text Then
                    DayPicker.Text = BeforeText.ToString
                    DayPicker.SelectionStart = BeforeCursor
                End If
                If FromDateTime IsNot Nothing Then
                    Dim days As Integer
                    If String.IsNullOrWhiteSpace(DayPicker.Text) Then
                        ' Empty text is treated as zero days, so the start date becomes now.
                        FromDateTime.SelectedDate = Now
                    ElseIf Integer.TryParse(DayPicker.Text, days) AndAlso days <= (Now - DateTime.MinValue).TotalDays Then
                        FromDateTime.SelectedDate = Now.AddDays(-days)
                    End If
                    If ToDateTime IsNot Nothing Then
                        ToDateTime.SelectedDate = Now
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns early until every date control exists. It then restores a one-day default covering
    ''' 00:00:00 through 23:59:59.
    ''' </summary>
    Private Sub ResetReportDates()
        If DayPicker Is Nothing OrElse FromDateTime Is Nothing OrElse ToDateTime Is Nothing OrElse FromTime Is Nothing OrElse ToTime Is Nothing Then Return
        FromDateTime.IsEnabled = True
        ToDateTime.IsEnabled = True
        ' This assignment can raise DayPicker_TextChanged, but any start and end dates it computes
        ' are overwritten by the next two lines.
        DayPicker.Text = 1
        FromDateTime.SelectedValue = Now
        ToDateTime.SelectedValue = Now
        ' Date.Parse on a time-only string gives that time on today's date.
        FromTime.SelectedValue = Date.Parse("00:00:00")
        ToTime.SelectedValue = Date.Parse("23:59:59")
    End Sub

    Private Sub TransactionGridView_DataLoaded(sender As Object, e As EventArgs) Handles TransactionGridView.DataLoaded
        If CurrentReport Is Nothing Then Return
        UpdateTransactionGridView()
    End Sub

    ''' <summary>
    ''' Transaction filters are matched by their TransactionType enum value rather than by an ID.
    ''' </summary>
    Private Sub TransactionGridView_SelectionChanged(sender As Object, e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles TransactionGridView.SelectionChanged
        If CurrentReport Is Nothing Then Return
        If CurrentReport.TransactionFilters Is Nothing Then Return

        If UpdatingTransactions Then Return

        For Each Transaction As TransTypes In e.RemovedItems
            Dim Filter = CurrentReport.TransactionFilters.ToList.Find(Function(x) x.TransactionType = Transaction.EnumValue)
            If Filter IsNot Nothing Then CurrentReport.TransactionFilters.Remove(Filter)
        Next

        For Each Transaction As TransTypes In e.AddedItems
            Dim Filter = CurrentReport.TransactionFilters.ToList.Find(Function(x) x.TransactionType = Transaction.EnumValue)
            If Filter Is Nothing Then CurrentReport.TransactionFilters.Create(Transaction.EnumValue)
        Next

        ' After the edit, if not all transactions are selected and the similar option is on,
        ' granted and denied filters are expanded to their related types.
        If Not AllTransactionsCheckBox.IsChecked AndAlso IncludeSimilarTransactions.IsChecked Then
            CheckIncludeAccessGranted()
            CheckIncludeAccessDenied()
        End If
    End Sub

    ''' <summary>
    ''' Also needs the grid to have items, since selection is rebuilt from
    ''' TransactionGridView.Items.
    ''' </summary>
    Private Sub UpdateTransactionGridView()
        If TransactionGridView Is Nothing Then Return

        UpdatingTransactions = True

        TransactionGridView.UnselectAll()

        If CurrentReport.TransactionFilters.Count > 0 AndAlso TransactionGridView.Items.Count > 0 Then
            For Each item As TransTypes In TransactionGridView.Items
                Dim Filter = CurrentReport.TransactionFilters.ToList.Find(Function(x) x.TransactionType = item.EnumValue)
                If Filter IsNot Nothing Then
                    TransactionGridView.SelectedItems.Add(item)
                End If
            Next
        End If

        UpdatingTransactions = False
    End Sub

    ''' <summary>
    ''' Checking the option applies the expansion at once to the report's existing transaction
    ''' filters.
    ''' </summary>
    Private Sub IncludeSimilarTransactions_Checked(sender As Object, e As RoutedEventArgs) Handles IncludeSimilarTransactions.Checked
        If AllTransactionsCheckBox.IsChecked.GetValueOrDefault Then Return
        If CurrentReport Is Nothing Then Return
        If CurrentReport.TransactionFilters Is Nothing Then Return
        CheckIncludeAccessGranted()
        CheckIncludeAccessDenied()
    End Sub

    ''' <summary>
    ''' Only when AccessGranted is among the report's transaction filters does this call
    ''' SelectAllAccessGrantedTransactions.
    ''' </summary>
    Private Sub CheckIncludeAccessGranted()
        Dim IncludesAccessGranted = CurrentReport.TransactionFilters.ToList.Find(Function(x) x.TransactionType = Enums.TransactionType.AccessGranted)
        If IncludesAccessGranted IsNot Nothing Then
            SelectAllAccessGrantedTransactions()
        End If
    End Sub

    ''' <summary>
    ''' Same check as CheckIncludeAccessGranted, for AccessDenied.
    ''' </summary>
    Private Sub CheckIncludeAccessDenied()
        Dim IncludesAccessDenied = CurrentReport.TransactionFilters.ToList.Find(Function(x) x.TransactionType = Enums.TransactionType.AccessDenied)
        If IncludesAccessDenied IsNot Nothing Then
            SelectAllAccessDeniedTransactions()
        End If
    End Sub

#End Region


End Class
