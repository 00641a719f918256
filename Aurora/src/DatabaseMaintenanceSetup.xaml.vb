' A WPF page for maintaining the application database. It shows the database size, version,
' location and last manual backup, and it runs a backup, compression, reindexing, purging, a
' daily-count CSV export and a first/last transaction date calculation for the sites selected in
' the grid. It also edits the one scheduled database backup task kept in ApplicationSettings.
' Loaded fills the labels and grids and hooks NavigationService.Navigating, so that leaving the
' page goes through ConfirmExit, which may call Save. Nearly every action first checks that the
' current principal has the "Master" role. During a manual backup, the click handler and a timer
' callback share BackupStatus.
Imports Valvivio.ResourceTools
Imports Valvivio.DAL.DbExtensions
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports System.Data
Imports System.Threading
Imports System.Printing
Imports Telerik.Windows.Controls.GridView
Imports System.Text
Imports System.IO

Partial Public Class DatabaseMaintenanceSetup
    Inherits Page
    ''' <summary>
    ''' Single data-access object behind the site list, size, last-backup, shrink, reindex,
    ''' daily-count, purge and date-range calls on this page.
    ''' </summary>
    Private ReadOnly dbMaintenance As DatabaseMaintenance
    ''' <summary>
    ''' Set after the Calculate prompt has been shown once, whatever the answer, so later Calculate
    ''' clicks on this page instance run at once without asking again.
    ''' </summary>
    Private DatesQuestionAsked As Boolean = False
    ''' <summary>
    ''' One TransTypes wrapper per TransactionType value, bound to TransactionGridView; Purge reads
    ''' the wrappers' EnumValue from the grid selection.
    ''' </summary>
    Private TransactionTypes As List(Of TransTypes)
    ''' <summary>
    ''' Shared between the timer thread and the backup wait loop. Values below 2 keep the loop
    ''' waiting, 2 means the backup completed, and any higher value (3 when the status cannot be
    ''' read) counts as failure.
    ''' </summary>
    Private BackupStatus As Integer = 0
    ''' <summary>
    ''' Folder opened by BackupPathButton; GetDatabaseInfo assigns it on Loaded, and it is refreshed
    ''' after each successful manual backup.
    ''' </summary>
    Private DefaultBackupPath As String
    ''' <summary>
    ''' Raised from DatabaseTabControl_SelectionChanged so a host can react to the schedule tab
    ''' being shown or to any other tab.
    ''' </summary>
    Public Event BackupScheduleDisplayed As EventHandler
    Public Event OtherTabsDisplayed As EventHandler

    Public Sub New()
        InitializeComponent()
        dbMaintenance = New DatabaseMaintenance

        ' Fills the list in the order [Enum].GetValues returns, so the grid lists the transaction
        ' types in enum value order.
        If TransactionTypes Is Nothing Then
            TransactionTypes = New List(Of TransTypes)

            For Each item As Enums.TransactionType In [Enum].GetValues(GetType(Enums.TransactionType))
                TransactionTypes.Add(New TransTypes(item))
            Next
        End If

        ' Add turns this off after creating a task, and a successful Save turns it back on.
        DeleteButton.IsEnabled = True

        ' The label is hidden on Loaded and only shown again after a successful manual backup,
        ' when it is reformatted with a freshly read path.
        BackupPathLabel.Content = String.Format(Utils.GetResource("BackupFilePath"), DefaultBackupPath)

        ' Only shows a message; construction continues, and the Loaded calls still query the
        ' database.
        If DatabaseState.CanConnect = False Then
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End If
    End Sub

    ''' <summary>
    ''' GetDatabaseInfo has to run before anything reads DefaultBackupPath; SetDates gives the purge
    ''' range a default of the whole of today.
    ''' </summary>
    Private Sub DatabaseMaintenanceSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        GetDatabaseSize()
        GetLastDatabaseBackup()
        GetDatabaseInfo()
        GetAllSites()

        SetDates()

        ' Each checkbox is null-checked before the purge options default to on: remove system
        ' logs, compress and remove person-last-seen.
        If RemoveSystemLogsCheckBox IsNot Nothing Then
            RemoveSystemLogsCheckBox.IsChecked = True
        End If

        If CompressCheckBox IsNot Nothing Then
            CompressCheckBox.IsChecked = True
        End If

        If RemovePersonLastSeenCheckBox IsNot Nothing Then
            RemovePersonLastSeenCheckBox.IsChecked = True
        End If

        ' Checking AllTransactionsCheckBox clears any grid selection through its Checked handler,
        ' so purge starts with no transaction filter.
        TransactionGridView.ItemsSource = TransactionTypes
        AllTransactionsCheckBox.IsChecked = True
        ' The handler detaches itself once ConfirmExit lets the user leave; until then, every
        ' navigation away from this page is checked.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        ' Re-reads the DataContext binding so the grid shows the ScheduledDatabaseBackup task that
        ' is current now.
        ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
        BackupPathLabel.Visibility = Visibility.Hidden
        BackupPathButton.Visibility = Visibility.Hidden
        MaintenanceTab.Focus()
    End Sub

    ''' <summary>
    ''' Filters the date-range choices: Days730 is accepted only with a MultiSite licence on a
    ''' server other than SQL Server Express, and every other range is always accepted.
    ''' </summary>
    Private Sub DateRangeViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        Dim item As Enums.DateRange = CType(TryCast(e.Item, [Enum]), Enums.DateRange)

        If item = Enums.DateRange.Days730 Then
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.MultiSite) AndAlso Not DatabaseMaintenance.IsSQLServerExpress Then
                e.Accepted = True
            Else
                e.Accepted = False
            End If
        Else
            e.Accepted = True
        End If
    End Sub

    ''' <summary>
    ''' Clears the grid first, so a refused permission or an early return leaves it empty rather
    ''' than showing stale sites.
    ''' </summary>
    Private Sub GetAllSites()
        SiteGridView.ItemsSource = Nothing

        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
        Else
            Dim allSites As New DataTable

            Try
                allSites = dbMaintenance.GetAllSites()

                If allSites Is Nothing Then
                    Return
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                ' After a lost connection, execution falls through and binds the grid to the empty
                ' DataTable created above.
                HelperFunctions.DisplayDatabaseNotFoundMessage()
            End Try

            SiteGridView.ItemsSource = allSites.DefaultView
        End If
    End Sub

    ''' <summary>
    ''' Shows the deleted-sites note if any row's Deleted column is True, stopping at the first
    ''' match, then clears the selection so that no site starts out chosen.
    ''' </summary>
    Private Sub SiteGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles SiteGridView.Loaded
        DeletedSitesTextBlock.Visibility = Visibility.Collapsed

        For Each item In SiteGridView.Items
            If item.Item("Deleted") = True Then
                DeletedSitesTextBlock.Visibility = Visibility.Visible
                Exit For
            End If
        Next

        SiteGridView.UnselectAll()
    End Sub

    Private Sub DatabaseTabControl_SelectionChanged(sender As Object, e As System.Windows.Controls.SelectionChangedEventArgs) Handles DatabaseTabControl.SelectionChanged
        ' SelectionChanged bubbles up from selectors nested inside the tabs, so only events raised
        ' by this tab control itself are handled.
        Dim TabControlSource As Boolean = TypeOf e.Source Is System.Windows.Controls.TabControl
        Dim SelfSelected As Boolean = e.Source Is sender

        If TabControlSource AndAlso SelfSelected Then
            ' A change with no added item falls to the Else branch and raises OtherTabsDisplayed.
            Dim Adding As Boolean = e.AddedItems.Count > 0

            If Adding AndAlso Object.Equals(e.AddedItems.Item(0), Me.ScheduledDatabaseBackupTab) Then
                Me.OnBackScheduleDisplayed(EventArgs.Empty)
            Else
                Me.OnOtherTabsDisplayed(EventArgs.Empty)
            End If
        End If
    End Sub

    Protected Overridable Sub OnBackScheduleDisplayed(ByVal e As EventArgs)
        RaiseEvent BackupScheduleDisplayed(Me, e)
    End Sub

    Protected Overridable Sub OnOtherTabsDisplayed(ByVal e As EventArgs)
        RaiseEvent OtherTabsDisplayed(Me, e)
    End Sub

    Private Sub SetDates()
        FromDate.SelectedValue = Date.Today
        ' Today's midnight plus one day minus one second gives 23:59:59 today, so the default
        ' range covers the whole day.
        ToDate.SelectedValue = Date.Today.AddDays(1).AddSeconds(-1)
    End Sub

    Private Sub GetDatabaseSize()
        Dim valueUsed As Double
        Dim valueAllocated As Double
        ' Returns a negative number on failure; the used and allocated figures come back through
        ' the ByRef arguments.
        Dim result As Double = dbMaintenance.DatabaseSize(valueUsed, valueAllocated)

        If result > -1 Then
            ' Format slots: {0} is the result, {1} used, {2} allocated and {3} the current time.
            SizeLabel.Content = String.Format(CStr(LocalizationExtension.GetResource("TotalDatabaseSize", Nothing)), result, valueUsed, valueAllocated, Now)
            SizeLabel.Foreground = System.Windows.Media.Brushes.White

            ' With a MultiSite licence on a server other than Express, the label stays white
            ' whatever the size.
            If SoftwareRegistration.IsLicensedFor(Enums.LicenseType.MultiSite) AndAlso Not DatabaseMaintenance.IsSQLServerExpress Then
                Return
            End If

            ' Colour thresholds, traced: used 8.5 gives Gold, used 9.2 gives Crimson, and used 6
            ' with allocated 10.5 gives Gold. Used below 8 with allocated below 10 stays White.
            If valueUsed >= 8 Then
                If valueUsed < 9 Then
                    SizeLabel.Foreground = System.Windows.Media.Brushes.Gold
                Else
                    SizeLabel.Foreground = System.Windows.Media.Brushes.Crimson
                End If
            ElseIf valueAllocated >= 10 Then
                SizeLabel.Foreground = System.Windows.Media.Brushes.Gold
            End If
        Else
            SizeLabel.Content = LocalizationExtension.GetResource("CouldNotGetDatabaseSize", Nothing)
            SizeLabel.Foreground = System.Windows.Media.Brushes.Gold
        End If
    End Sub

    Private Sub GetLastDatabaseBackup()
        Dim manBackupDate As Date
        ' True when a manual backup is recorded; the date is returned through the ByRef argument.
        Dim manBackup As Boolean = dbMaintenance.LastManualBackup(manBackupDate)

        If manBackup Then
            LastBackupLabel.Content = String.Format(CStr(LocalizationExtension.GetResource("LastManualBackup", Nothing)), manBackupDate)
        Else
            ' With no record, the "no records found" text fills the same format slot that the date
            ' would.
            LastBackupLabel.Content = String.Format(LocalizationExtension.GetResource("LastManualBackup", Nothing), LocalizationExtension.GetResource("NoRecordsFound", Nothing))
        End If
    End Sub

    Private Sub GetDatabaseInfo()
        ' These start as empty and zero, so the checks below have a value to test if the call
        ' leaves them untouched.
        Dim databaseVersion As String = String.Empty
        Dim databaseLocation As String = String.Empty
        Dim forwardCompatibility As Integer = 0
        DatabaseMaintenance.GetDatabaseInfo(databaseVersion, databaseLocation, forwardCompatibility)

        ' An empty version shows the "could not get" text, and an empty location hides the
        ' location label entirely.
        If String.IsNullOrEmpty(databaseVersion) Then
            VersionLabel.Content = LocalizationExtension.GetResource("CouldNotGetDatabaseVersion", Nothing)
        Else
            VersionLabel.Content = databaseVersion
        End If

        If databaseLocation.Length > 0 Then
            LocationLabel.Content = String.Format(LocalizationExtension.GetResource("DatabaseLocation", Nothing), databaseLocation)
            LocationLabel.Visibility = Visibility.Visible
        Else
            LocationLabel.Visibility = Visibility.Collapsed
        End If

        DefaultBackupPath = DatabaseMaintenance.GetDatabaseBackupLocation()
    End Sub

    Private Sub BackupButton_Click(sender As Object, e As RoutedEventArgs) Handles BackupButton.Click
        'make sure the agent is running
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            Try
                ' Only AgentNotRunning and NoDatabaseConnection stop the backup. Any other status goes on to
                ' the question.
                Select Case Agent.IsAgentRunning()
                    Case Enums.ReturnStatus.AgentNotRunning
                        HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("AgentNotRunningMessage", Nothing)), Me.Title)
                        Return
                    Case Enums.ReturnStatus.NoDatabaseConnection
                        HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("DatabaseDisconnected", Nothing)), Me.Title)
                        Return
                End Select

                ' Yes requests the backup and waits here for it to finish. No only requests it and
                ' returns without waiting. Cancel or closing the box does nothing. No is the
                ' default button.
                Select Case MessageBox.Show(CStr(LocalizationExtension.GetResource("DatabaseBackupWaitQuestion", Nothing)), Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.No)
                    Case MessageBoxResult.Yes
                        Using New WaitCursor
                            ' The backup is requested before the timer starts, and the timer then
                            ' polls the agent's status every 10 seconds on a timer thread.
                            Agent.SetManualBackupToRun()
                            Dim dbTimer As New System.Timers.Timer

                            AddHandler dbTimer.Elapsed, AddressOf dbTimer_Elapsed

                            dbTimer.Interval = 10000
                            ' Reset before Start, so a finished status left by an earlier backup
                            ' cannot end the wait at once.
                            BackupStatus = 0
                            dbTimer.Start()

                            Try
                                ' Spins on the calling thread until the timer writes 2 or higher;
                                ' Volatile.Read makes each pass see the timer thread's latest
                                ' write.
                                While Volatile.Read(BackupStatus) < 2
                                End While

                                dbTimer.Stop()

                                ' Only exactly 2 is treated as success; 3 and any other value
                                ' above 2 report failure.
                                If BackupStatus = 2 Then
                                    HelperFunctions.DisplayInfoMessage(Utils.GetResource("DatabaseBackupCompleted"), Me.Title)
                                    ' The label uses the current time, not a date read back from
                                    ' the database.
                                    LastBackupLabel.Content = String.Format(CStr(LocalizationExtension.GetResource("LastManualBackup", Nothing)), Now)
                                    ' The backup location is read again and shown with its button,
                                    ' which opens it in Explorer.
                                    DefaultBackupPath = DatabaseMaintenance.GetDatabaseBackupLocation()
                                    BackupPathLabel.Content = String.Format(Utils.GetResource("BackupFilePath"), DefaultBackupPath)
                                    BackupPathLabel.Visibility = Visibility.Visible
                                    BackupPathButton.Visibility = Visibility.Visible
                                Else
                                    HelperFunctions.DisplayInfoMessage(Utils.GetResource("DatabaseBackupFailed"), Me.Title)
                                End If
                            Catch ex As Exception
                                HelperFunctions.DisplayExceptionMessageLogError("Manual Database Backup", Utils.GetResource("DatabaseBackupFailed"), Me.Title, ex)
                            Finally
                                ' In Finally, so the timer's callback is detached whether the
                                ' backup succeeded, failed or threw.
                                RemoveHandler dbTimer.Elapsed, AddressOf dbTimer_Elapsed
                            End Try
                        End Using
                    Case MessageBoxResult.No
                        Agent.SetManualBackupToRun()
                    Case Else
                        Return
                End Select
            Catch ex As ValvivioDatabaseException
                ' Catches database exceptions raised by the agent check or by the requests, and
                ' shows their own message.
                HelperFunctions.DisplayExceptionMessageLogError("Manual Database Backup", ex.Message, Me.Title, ex)
            End Try
        End If
    End Sub

    Private Sub BackupPathButton_Click(sender As Object, e As RoutedEventArgs) Handles BackupPathButton.Click
        ' The path is wrapped in quotes so a folder name with spaces reaches Explorer as one
        ' argument.
        Process.Start("explorer.exe", """" & DefaultBackupPath & """")
    End Sub

    ''' <summary>
    ''' Called on each timer tick. It copies the agent's manual-backup status into BackupStatus with
    ''' a volatile write, so the waiting loop sees it.
    ''' </summary>
    Public Sub dbTimer_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs)
        Try
            Volatile.Write(BackupStatus, Agent.ManualBackupStatus)
        Catch ex As Exception
            ' A status that cannot be read counts as a failed backup, so the wait loop ends.
            Volatile.Write(BackupStatus, 3)
        End Try
    End Sub

    Private Sub RestoreButton_Click(sender As Object, e As RoutedEventArgs) Handles RestoreButton.Click
        ' Only shows restore instructions; no restore is done from this page.
        HelperFunctions.DisplayInfoMessage(CStr(LocalizationExtension.GetResource("DatabaseRestoreInstructions", Nothing)), CStr(LocalizationExtension.GetResource("DatabaseMaintenance", Nothing)))
    End Sub

    Private Sub CompressButton_Click(sender As Object, e As RoutedEventArgs) Handles CompressButton.Click
        'make sure they performed the task they want.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            ' Prompt layout: {1} title, three line breaks, {2} time warning, two line breaks, {3}
            ' question. No is the default button.
            Dim result As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, Utils.GetResource("CompressDatabase"), Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

            If result = MessageBoxResult.Yes Then
                Using New WaitCursor
                    Try
                        dbMaintenance.ShrinkUsingSQL()
                        ' The size is re-read after compression so the label and its colour
                        ' reflect the new size; if the shrink throws, the size is not refreshed.
                        GetDatabaseSize()
                        HelperFunctions.DisplayInfoMessage(Utils.GetResource("DatabaseCompressCompleted"), Me.Title)
                    Catch ex As Exception
                        HelperFunctions.DisplayExceptionMessageLogError("Database Compression Error", Utils.GetResource("DatabaseCompressError"), Me.Title, ex)
                    End Try
                End Using
            End If
        End If
    End Sub

    Private Sub ReindexButton_Click(sender As Object, e As RoutedEventArgs) Handles ReindexButton.Click
        'make sure they performed the task they want.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            ' Same prompt layout as compression, with the reindex title, and No as the default
            ' button.
            Dim result As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, LocalizationExtension.GetResource("ReindexDatabase", Nothing), Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

            If result = MessageBoxResult.Yes Then
                Using New WaitCursor
                    Try
                        dbMaintenance.Reindex()
                        HelperFunctions.DisplayInfoMessage(CStr(LocalizationExtension.GetResource("DatabaseReindexCompleted", Nothing)), Me.Title)
                    Catch ex As Exception
                        HelperFunctions.DisplayExceptionMessageLogError("Database Reindex Error", CStr(LocalizationExtension.GetResource("DatabaseReindexError", Nothing)), Me.Title, ex)
                    End Try
                End Using
            End If
        End If
    End Sub

    Private Sub AllTransactionsCheckBox_Checked(sender As Object, e As RoutedEventArgs) Handles AllTransactionsCheckBox.Checked
        ' Guards against a Checked event raised before the grid exists.
        If TransactionGridView Is Nothing Then
            Return
        End If

        ' Clearing the selection keeps the grid in line with "all types"; Purge ignores the grid
        ' selection in that case anyway.
        TransactionGridView.UnselectAll()
    End Sub

    Private Sub SizeButton_Click(sender As Object, e As RoutedEventArgs) Handles SizeButton.Click
        ' Re-queries the size and recolours the label on demand.
        GetDatabaseSize()
    End Sub

    Private Sub CalculateButton_Click(sender As Object, e As RoutedEventArgs) Handles CalculateButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            If SiteGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Else
                If DatesQuestionAsked Then
                    CalculateTransactionDates()
                Else
                    ' Unlike the other prompts, Yes is the default here. The flag below is set
                    ' whether the user answered Yes or No.
                    Dim result As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{0}{2}{0}{0}{3}", Environment.NewLine, LocalizationExtension.GetResource("CalculateFirstAndLastTransactionDates", Nothing), Utils.GetResource("DatabaseTimeWarning"), Utils.GetResource("DoYouWishToContinue")), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.Yes)

                    If result = MessageBoxResult.Yes Then
                        CalculateTransactionDates()
                    End If

                    DatesQuestionAsked = True
                End If
            End If
        End If
    End Sub

    Private Sub ExportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            If SiteGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Else
                Using New WaitCursor
                    Try
                        Dim sites As New List(Of Guid)

                        ' Selected items are rows of the sites table view; each one's ID column is
                        ' read as a Guid.
                        For Each site In SiteGridView.SelectedItems
                            sites.Add(CType(site.Item("ID"), Guid))
                        Next

                        Dim ds As DataSet = dbMaintenance.DailyCounts(sites)

                        ' The dataset from DailyCounts is expected to hold a table named
                        ' "DailyCount"; with no rows, a message is shown and no file is written.
                        If ds.Tables("DailyCount").Rows.Count = 0 Then
                            HelperFunctions.DisplayInfoMessage(LocalizationExtension.GetResource("ExportDailyCounts", Nothing) & Environment.NewLine & LocalizationExtension.GetResource("NoRecordsFound", Nothing), Me.Title)
                        Else
                            Dim builder As New System.Text.StringBuilder

                            ' Five header columns, which the row loop assumes match the order of
                            ' the table's columns.
                            builder.Append(LocalizationExtension.GetResource("DailyCount", Nothing) & "," & Utils.GetResource("Day") & "," & Utils.GetResource("Month") & "," & Utils.GetResource("Year") & "," & Utils.GetResource("Site") & Environment.NewLine)

                            For Each row As DataRow In ds.Tables("DailyCount").Rows
                                For Each value In row.ItemArray
                                    ' Every value is followed by a comma, including the last one
                                    ' in the row.
                                    builder.Append(value.ToString & ",")
                                Next

                                ' Replaces only the final character, the trailing comma, with a
                                ' line break. Example: "12,3,5,7,North," becomes "12,3,5,7,North"
                                ' and a new line.
                                builder.Replace(",", vbCrLf, builder.Length - 1, 1)
                            Next

                            ' Saved in My Documents under a name holding the year, month and day;
                            ' D2 pads the month and day, so month 3 becomes 03.
                            Dim exportFilename As String = String.Format("{0}\Aurora Transaction Daily Count {1:D2}-{2:D2}-{3:D2}.csv", Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), Now.Year, Now.Month, Now.Day)

                            ' Append is False, so a second export on the same day overwrites that
                            ' day's file.
                            My.Computer.FileSystem.WriteAllText(exportFilename, builder.ToString, False)
                            HelperFunctions.DisplayInfoMessage(String.Format("{1}{0}{0}{2}: {3}", Environment.NewLine, LocalizationExtension.GetResource("ExportDailyCounts", Nothing), LocalizationExtension.GetResource("SavedTo", Nothing), exportFilename), Me.Title)
                        End If
                    Catch ex As Exception
                        HelperFunctions.DisplayExceptionMessageLogError("Daily Count Error", CStr(LocalizationExtension.GetResource("DailyCountError", Nothing)), Me.Title, ex)
                    End Try
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks run in order: role, at least one site, a transaction filter, date order, then
    ''' confirmation. Each failure shows a message and stops.
    ''' </summary>
    Private Sub PurgeButton_Click(sender As Object, e As RoutedEventArgs) Handles PurgeButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            If SiteGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Me.Title)
            Else
                ' Without "all transactions", at least one transaction type must be selected in
                ' the grid.
                If Not AllTransactionsCheckBox.IsChecked AndAlso TransactionGridView.SelectedItems.Count = 0 Then
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("OneTransactionFilter"), Me.Title)
                    Return
                End If

                ' Both dates are read and their order checked even when AllDatesRadioButton is
                ' chosen.
                Dim fromDateChecked As Date = CType(FromDate.SelectedValue, Date)
                Dim toDateChecked As Date = CType(ToDate.SelectedValue, Date)

                If toDateChecked < fromDateChecked Then
                    HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("FromDateGreaterThanToDate", Nothing), Me.Title)
                    Return
                End If

                Dim result As MessageBoxResult = MessageBox.Show(String.Format("{1}{0}{0}{2}", Environment.NewLine, LocalizationExtension.GetResource("DatabasePurgeInfo", Nothing), Utils.GetResource("DoYouWishToContinue")), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)

                If result <> MessageBoxResult.Yes Then
                    Return
                End If

                Dim sites As New List(Of Guid)
                Dim siteList As New StringBuilder

                ' Builds both the ID list and a comma-separated list of site names, which is
                ' passed along to Purge.
                For Each site In SiteGridView.SelectedItems
                    sites.Add(CType(site.Item("ID"), Guid))
                    siteList.Append(String.Format("{0}, ", site.Item("Name").ToString))
                Next

                ' Removes the trailing ", ". Example: "North, South, " becomes "North, South".
                If siteList.Length > 0 Then
                    siteList.Remove(siteList.Length - 2, 2)
                End If

                ' Stays empty when all transactions are chosen; otherwise it collects each
                ' selected type once, skipping duplicates.
                Dim selectedList As New List(Of Enums.TransactionType)

                If Not AllTransactionsCheckBox.IsChecked Then
                    For Each transType As TransTypes In TransactionGridView.SelectedItems
                        Dim selectedType As Enums.TransactionType = transType.EnumValue

                        If selectedList.Contains(selectedType) = False Then
                            selectedList.Add(selectedType)
                        End If
                    Next
                End If

                Using New WaitCursor
                    Try
                        ' The nullable checkbox states are converted with CBool; the dates are
                        ' passed whether or not AllDates is chosen.
                        dbMaintenance.Purge(sites, siteList.ToString, selectedList, CBool(AllDatesRadioButton.IsChecked), fromDateChecked, toDateChecked, CBool(RemoveSystemLogsCheckBox.IsChecked), CBool(CompressCheckBox.IsChecked), CBool(RemovePersonLastSeenCheckBox.IsChecked))
                        HelperFunctions.DisplayInfoMessage(CStr(LocalizationExtension.GetResource("PurgeCompleted", Nothing)), Me.Title)
                    Catch ex As Exception
                        HelperFunctions.DisplayExceptionMessageLogError("Purge Error", CStr(LocalizationExtension.GetResource("PurgeError", Nothing)), Me.Title, ex)
                    End Try
                End Using
            End If
        End If
    End Sub

    Private Sub CalculateTransactionDates()
        Using New WaitCursor
            Try
                ' Both dates start at MinValue, so if both are still MinValue after the call, the
                ' selected sites are reported as having no transactions.
                Dim minDate As Date = Date.MinValue
                Dim maxDate As Date = Date.MinValue
                Dim sites As New List(Of Guid)

                For Each site In SiteGridView.SelectedItems
                    sites.Add(CType(site.Item("ID"), Guid))
                Next

                ' The earliest and latest transaction dates come back through the ByRef arguments.
                dbMaintenance.CalculateTransactionDates(sites, minDate, maxDate)

                If (minDate = Date.MinValue) AndAlso (maxDate = Date.MinValue) Then
                    HelperFunctions.DisplayInfoMessage(LocalizationExtension.GetResource("SelectedSitesHaveNoTransactions", Nothing), Me.Title)
                Else
                    HelperFunctions.DisplayInfoMessage(String.Format(CStr(LocalizationExtension.GetResource("CalculatedTransactionDates", Nothing)), minDate, maxDate), Me.Title)
                End If
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessageLogError("Calculate Dates Error", CStr(LocalizationExtension.GetResource("CalculateFirstAndLastTransactionDatesError", Nothing)), Me.Title, ex)
            End Try
        End Using
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs) Handles DeleteButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            If DatabaseState.CanConnect = False Then
                HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Else
                Try
                    ' Acts only when a scheduled backup task exists; otherwise the click does
                    ' nothing.
                    Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

                    If backupTask IsNot Nothing Then
                        Dim result As MessageBoxResult = MessageBox.Show(String.Format(LocalizationExtension.GetResource("ConfirmDeletionOf", Nothing), backupTask.Name), Utils.GetResource("ScheduledDatabaseBackup"), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)

                        If result = MessageBoxResult.Yes Then
                            ' After Yes, the task is removed from the ScheduledTasks collection
                            ' and the grid is rebound so it no longer shows the task.
                            ApplicationSettings.ScheduledTasks.Remove(backupTask)
                            ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
                        End If
                    End If
                Catch ex As ValvivioDatabaseConnectionLostException
                    HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
                Catch ex As Exception
                    HelperFunctions.DisplayExceptionMessageLogError("Delete Error", CStr(LocalizationExtension.GetResource("DeleteError", Nothing)), Me.Title, ex)
                End Try
            End If
        End If
    End Sub

    Private Sub AddButton_Click(sender As Object, e As RoutedEventArgs) Handles AddButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            If DatabaseState.CanConnect = False Then
                HelperFunctions.DisplayDatabaseConnectionAddFailMessage()
            Else
                ' Creates a task only if none exists yet, so there is at most one scheduled
                ' database backup at a time.
                Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

                If backupTask Is Nothing Then
                    ApplicationSettings.ScheduledTasks.Create(Enums.ScheduleType.DatabaseBackup)
                    ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
                    ' Delete stays disabled until Save succeeds and turns it back on.
                    DeleteButton.IsEnabled = False
                End If
            End If
        End If
    End Sub

    Private Sub BrowseButton_Click(sender As Object, e As RoutedEventArgs) Handles BrowseButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            Try
                Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

                If backupTask IsNot Nothing Then
                    Dim dialog As New System.Windows.Forms.FolderBrowserDialog

                    ' The task's Location changes only when the dialog returns OK; the grid is
                    ' rebound either way.
                    If dialog.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                        backupTask.Location = dialog.SelectedPath
                    End If

                    ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessageLogError("Database Backup Save File Path", Utils.GetResource("ErrorSettingPath"), Me.Title, ex)
            End Try
        End If
    End Sub

    Private Sub DeletePathButton_Click(sender As Object, e As RoutedEventArgs) Handles DeletePathButton.Click
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return
        Else
            Try
                Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

                If backupTask IsNot Nothing Then
                    ' Clears the task's backup location, then rebinds the grid to show the change.
                    backupTask.Location = Nothing
                    ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionDeleteFailMessage()
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessageLogError("Database Backup Save File Path", Utils.GetResource("ErrorSettingPath"), Me.Title, ex)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when both the grid bindings and the task pass validation and the task
    ''' saves without error.
    ''' </summary>
    Public Function Save() As Boolean
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return False
        Else
            If DatabaseState.CanConnect = False Then
                HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
                ' Nothing converts to False for a Boolean result, so callers see False here and
                ' below.
                Return Nothing
            Else
                Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

                If backupTask Is Nothing Then
                    Return Nothing
                Else
                    Dim result As Boolean = False
                    Dim errorMessages As New List(Of String)
                    Dim errors As New List(Of ValvivioValidationError)

                    ' AndAlso skips the task's own validation when the grid is invalid; only the
                    ' grid messages are then shown.
                    If ValidationHelper.IsValid(ScheduledDatabaseBackupGrid, errorMessages) AndAlso backupTask.Validate(errors) Then
                        Try
                            backupTask.Save()
                            result = True
                            DeleteButton.IsEnabled = True
                        Catch ex As ValvivioValidationException
                            ' The property errors carried by the exception are mapped back onto
                            ' the grid bindings so the failing fields are marked.
                            ValidationHelper.RevalidateBindings(ScheduledDatabaseBackupGrid, ex.InvalidPropertyErrors)
                            HelperFunctions.DisplayErrorMessage(ex.Message, Me.Title)
                        Catch ex As ValvivioConcurrencyException
                            Dim dbresult As MessageBoxResult = MessageBox.Show(LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing), LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing), MessageBoxButton.YesNo, MessageBoxImage.Warning)

                            ' The Yes/No answer picks the Refresh argument: No passes False and
                            ' Yes passes True. Either way, the result stays False.
                            If dbresult = MessageBoxResult.No Then
                                ApplicationSettings.ScheduledTasks.Refresh(False)
                            Else
                                ApplicationSettings.ScheduledTasks.Refresh(True)
                            End If
                        Catch ex As ValvivioDatabaseConnectionLostException
                            HelperFunctions.DisplayDatabaseConnectionSaveFailMessage()
                        Catch ex As Exception
                            HelperFunctions.DisplayExceptionMessageLogError("Scheduled Task - Save Error", CStr(LocalizationExtension.GetResource("SaveError", Nothing)), CStr(LocalizationExtension.GetResource("ScheduledTask", Nothing)), ex)
                        End Try
                    Else
                        For Each item As ValvivioValidationError In errors
                            Dim message As String

                            ' Each message starts with the instance's Name property when it exists
                            ' and isn't blank, otherwise with its type name, for example "TaskA:
                            ' <error>".
                            If ((item.Instance.GetType.GetProperty("Name") IsNot Nothing) AndAlso (Not String.IsNullOrWhiteSpace(item.Instance.Name))) Then
                                message = String.Format("{0}: {1}", item.Instance.Name, item.ErrorMessage)
                            Else
                                message = String.Format("{0}: {1}", item.Instance.GetType.Name, item.ErrorMessage)
                            End If

                            ' Grid messages and task messages are merged with duplicates skipped,
                            ' then shown one per line in a single box.
                            If Not errorMessages.Contains(message) Then
                                errorMessages.Add(message)
                            End If
                        Next

                        Dim builder As New StringBuilder

                        For Each item In errorMessages
                            builder.AppendLine(item)
                        Next

                        HelperFunctions.DisplayErrorMessage(builder.ToString, CStr(LocalizationExtension.GetResource("ScheduledTask", Nothing)))
                    End If

                    Return result
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' True lets the caller leave. The cases: there is no task, the task is unchanged, Yes with a
    ''' successful Save, or No, which rejects the pending edits. Cancel or closing the box returns
    ''' False.
    ''' </summary>
    Public Function ConfirmExit(Optional goToSearch As Boolean = True) As Boolean
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermission", Nothing), Me.Title), Me.Title)
            Return False
        Else
            Dim backupTask As ScheduledTask = ApplicationSettings.ScheduledDatabaseBackup

            If backupTask Is Nothing Then
                Return True
            Else
                Dim result As Boolean = True

                If backupTask.WasModified Then
                    Select Case MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)), CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                        Case MessageBoxResult.Yes
                            Using New WaitCursor
                                result = Save()
                            End Using
                        Case MessageBoxResult.No
                            Using New WaitCursor
                                Dim newTask As ScheduledTask = backupTask

                                backupTask = Nothing
                                ' RejectChanges is called on the task to undo the unsaved edits
                                ' before leaving.
                                newTask.RejectChanges()
                            End Using
                        Case Else
                            result = False
                    End Select
                End If

                Return result
            End If
        End If
    End Function

    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        ' Leaving is allowed only when the database can be reached and ConfirmExit agrees;
        ' otherwise the navigation is cancelled.
        If DatabaseState.CanConnect AndAlso ConfirmExit() Then
            ' Detached once leaving is allowed, so later navigations elsewhere in the app are not
            ' checked by this page.
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    Friend Sub Refresh()
        ' Reloads the scheduled tasks with False, the same argument Save uses for a No answer to
        ' the concurrency question, then rebinds the grid to the current task.
        ApplicationSettings.ScheduledTasks.Refresh(False)
        ScheduledDatabaseBackupGrid.GetBindingExpression(DataContextProperty).UpdateTarget()
    End Sub
End Class
