' Lets a user narrow the system log with optional criteria, search the database, show the matching
' entries in a grid and open them in a modal report viewer. The constructor sets today's date
' range and builds the sorted action list, and the Loaded handler then selects every site and
' resets all criteria. SearchButton_Click checks each enabled criterion, calls
' CreateReport.SystemLog and keeps the result in dt, which RunReportButton_Click later hands to
' the viewer with optional settings text from GetReportSettings. A search must therefore succeed
' before a report can run, and unchecking any criterion box resets the input that belongs to it.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports System.Text

Public Class SystemLogReportPage
    ''' <summary>
    ''' Result of the last search call, assigned only in SearchButton_Click and read by
    ''' RunReportButton_Click as the viewer's data.
    ''' </summary>
    Private dt As DataTable
    ''' <summary>
    ''' One SystemLogType wrapper per listed SystemTransactionType value, used as the ActionComboBox
    ''' item source.
    ''' </summary>
    Private SystemLogTypes As List(Of SystemLogType)

    Public Sub New()
        InitializeComponent()

        ' Defaults span the whole current day, from midnight to 23:59:59, so a date search with
        ' untouched pickers covers today.
        FromDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        ToDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 23, 59, 59)

        ' The user filter lists the principals exposed by the current thread principal.
        UpdatedByComboBox.DataContext = TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Principals

        If SystemLogTypes Is Nothing Then
            SystemLogTypes = New List(Of SystemLogType)

            For Each enumValue As Enums.SystemTransactionType In [Enum].GetValues(GetType(Enums.SystemTransactionType))
                ' WatchDog is listed only when the WatchDog setting reads "1"; GetSetting returns
                ' the given default "" when the setting is absent, so the option stays hidden by
                ' default.
                If enumValue = Enums.SystemTransactionType.WatchDog AndAlso GetSetting("Valvivio Aurora", "WatchDog", "WatchDog", "") <> "1" Then
                    '//Don't show the WatchDog option.
                Else
                    SystemLogTypes.Add(New SystemLogType(enumValue))
                End If
            Next
        End If

        ' Sorting by FriendlyName puts the actions in alphabetical order instead of enum order, so
        ' index 0 is the alphabetically first action.
        SystemLogTypes.Sort(Function(x, y) x.FriendlyName.CompareTo(y.FriendlyName))

        Me.ActionComboBox.ItemsSource = SystemLogTypes
    End Sub

#Region " Event Handlers "

#Region " Search Criteria Checkboxes "

    ''' <summary>
    ''' Restores the whole-day default used by the constructor.
    ''' </summary>
    Private Sub DateRangeCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles DateRangeCheckBox.Unchecked
        FromDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 0, 0, 0)
        ToDate.SelectedValue = New Date(Date.Now.Year, Date.Now.Month, Date.Now.Day, 23, 59, 59)
    End Sub

    Private Sub UpdatedByCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles UpdatedByCheckBox.Unchecked
        ' Resets the user filter to the first principal in the list.
        UpdatedByComboBox.SelectedIndex = 0
    End Sub

    Private Sub WorkstationCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles WorkstationCheckBox.Unchecked
        WorkstationTextBox.Clear()
    End Sub

    Private Sub ActionCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles ActionCheckBox.Unchecked
        ' Resets to the first entry of the sorted action list.
        ActionComboBox.SelectedIndex = 0
    End Sub

    Private Sub TypeCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles TypeCheckBox.Unchecked
        TypeComboBox.SelectedIndex = 0
    End Sub

    Private Sub NameCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles NameCheckBox.Unchecked
        NameTextBox.Clear()
    End Sub

    Private Sub ActionDetailsCheckBox_Unchecked(sender As Object, e As RoutedEventArgs) Handles ActionDetailsCheckBox.Unchecked
        ActionDetailsTextBox.Clear()
    End Sub

#End Region 'Search Criteria Checkboxes

    ''' <summary>
    ''' Clearing the criteria sets each box to False, which raises that box's Unchecked handler and
    ''' resets its input only if the box was checked.
    ''' </summary>
    Private Sub SystemLogReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        '//This ensures that the correct site row(s) are selected.
        SiteGridView.SelectAll()
        IncludeLogsAcrossSites.IsChecked = True

        ClearSearchCriteria()
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' Selects every site whenever the grid itself loads, so all sites start out chosen.
    ''' </summary>
    Private Sub SiteGridView_Loaded(ByVal sender As Object, ByVal e As System.EventArgs) Handles SiteGridView.Loaded
        SiteGridView.SelectAll()
    End Sub

    ''' <summary>
    ''' Hides AutoExportSchedule from the object type choices; e.Item is converted with CInt and
    ''' compared with the enum value.
    ''' </summary>
    Private Sub ObjectTypes_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        If CInt(e.Item) = Enums.ObjectType.AutoExportSchedule Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If
    End Sub

#Region " Button Clicks "

    Private Sub ClearButton_Click(sender As Object, e As RoutedEventArgs) Handles ClearButton.Click
        ClearSearchCriteria()
    End Sub

    ''' <summary>
    ''' Clearing the grid here means the Items.Count check in RunReportButton_Click blocks a report
    ''' until a new search fills the grid.
    ''' </summary>
    Private Sub ClearSearchCriteria()
        DateRangeCheckBox.IsChecked = False
        UpdatedByCheckBox.IsChecked = False
        WorkstationCheckBox.IsChecked = False
        ActionCheckBox.IsChecked = False
        TypeCheckBox.IsChecked = False
        NameCheckBox.IsChecked = False
        ActionDetailsCheckBox.IsChecked = False
        MaxComboBox.SelectedIndex = 0
        ShowActionDetailsCheckBox.IsChecked = True
        LogGridView.ItemsSource = Nothing
    End Sub

    Private Sub SearchButton_Click(sender As Object, e As RoutedEventArgs) Handles SearchButton.Click
        ' The grid is emptied first, so any failed check below leaves nothing that a report could
        ' be run on.
        LogGridView.ItemsSource = Nothing

        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseNotFoundMessage()

            Exit Sub
        End If

        ' Both conditions must hold: the user needs the Master or Administrator role and also
        ' CanRunReports. For example, an Administrator without CanRunReports is refused.
        If Not ValvivioPrincipal.IsInAnyRole("Master", "Administrator") OrElse Not ValvivioPrincipal.PrincipalIsInRole("CanRunReports") Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Exit Sub
        End If

        Try
            ' A site selection is needed only when logs across sites are not included.
            If Not IncludeLogsAcrossSites.IsChecked AndAlso
                    SiteGridView.SelectedItems.Count = 0 Then

                DisplayErrorMessage(GetResource("PleaseSelectSite"), Title)

                Exit Sub
            End If

            ' Dates are checked only when the range is enabled. Equal From and To values pass, and
            ' only a From later than To is rejected.
            If DateRangeCheckBox.IsChecked = True Then
                If Not FromDate.SelectedValue.HasValue OrElse
                        Not ToDate.SelectedValue.HasValue Then

                    DisplayErrorMessage(GetResource("PleaseSelectReportDates"), Title)

                    Exit Sub
                ElseIf FromDate.SelectedValue > ToDate.SelectedValue Then
                    DisplayErrorMessage(GetResource("FromDateGreaterThanToDate"), Title)

                    Exit Sub
                End If
            End If

            ' Guid.Empty stands for no user filter. A selected principal whose ID is empty is
            ' treated as no choice.
            Dim UpdatedBy As Guid = Guid.Empty

            If UpdatedByCheckBox.IsChecked = True Then
                UpdatedBy = CType(UpdatedByComboBox.SelectedValue, ValvivioPrincipal).ID

                If UpdatedBy = Guid.Empty Then
                    DisplayErrorMessage(GetResource("PleaseSelectUser"), Title)

                    Exit Sub
                End If
            End If

            ' Text made only of whitespace counts as no workstation.
            If WorkstationCheckBox.IsChecked AndAlso String.IsNullOrWhiteSpace(WorkstationTextBox.Text) Then
                DisplayErrorMessage(GetResource("PleaseSelectWorkstation"), Title)

                Exit Sub
            End If

            ' -1 marks no action filter and is what SystemLog receives while the action box is
            ' unchecked.
            Dim SystemTransactionType As Enums.SystemTransactionType = CType(-1, Enums.SystemTransactionType)

            If ActionCheckBox.IsChecked = True Then
                SystemTransactionType = CType(ActionComboBox.SelectedValue, SystemLogType).EnumValue

                If SystemTransactionType < 0 Then
                    DisplayErrorMessage(GetResource("PleaseSelectAction"), Title)

                    Exit Sub
                End If
            End If

            ' -1 likewise marks no object type filter.
            Dim ObjectType As Enums.ObjectType = CType(-1, Enums.ObjectType)

            If TypeCheckBox.IsChecked = True Then
                ObjectType = CType(TypeComboBox.SelectedValue, Enums.ObjectType)

                If ObjectType < 0 Then
                    DisplayErrorMessage(GetResource("PleaseSelectType"), Title)

                    Exit Sub
                End If
            End If

            ' The maximum must parse to a whole number from 1 to 30000. For example, 30000 passes
            ' and 0 or 30001 is rejected.
            If CInt(MaxComboBox.Text) <= 0 OrElse CInt(MaxComboBox.Text) > 30000 Then
                DisplayErrorMessage(GetResource("PleaseCheckMaximumNumberOfSystemLogs"), Title)

                Exit Sub
            End If

            ' IDs are collected from the current selection even when logs across sites are
            ' included, and SystemLog receives both the list and that flag.
            Dim SiteIDs As New List(Of Guid)

            For Each site As Site In SiteGridView.SelectedItems
                SiteIDs.Add(site.ID)
            Next

            ' Each filter flag travels with its value, so SystemLog can tell which values apply.
            ' Unchecked filters still send their defaults: today's dates, Guid.Empty, the -1
            ' markers and the current text.
            dt = CreateReport.SystemLog(SiteIDs,
                                        IncludeLogsAcrossSites.IsChecked.Value,
                                        DateRangeCheckBox.IsChecked.Value,
                                        UpdatedByCheckBox.IsChecked.Value,
                                        WorkstationCheckBox.IsChecked.Value,
                                        ActionCheckBox.IsChecked.Value,
                                        TypeCheckBox.IsChecked.Value,
                                        NameCheckBox.IsChecked.Value,
                                        ActionDetailsCheckBox.IsChecked.Value,
                                        MaxComboBox.Text,
                                        FromDate.SelectedValue.Value,
                                        ToDate.SelectedValue.Value,
                                        UpdatedBy,
                                        WorkstationTextBox.Text,
                                        SystemTransactionType,
                                        ObjectType,
                                        NameTextBox.Text,
                                        ActionDetailsTextBox.Text)

            ' A Nothing result ends the search without a message, while an empty table shows an
            ' informational message. Either way the grid stays empty.
            If dt Is Nothing Then
                Exit Sub
            ElseIf dt.Rows.Count = 0 Then
                DisplayInfoMessage(GetResource("NoSystemLogEntriesFoundWithSearchCriteria"), Title)

                Exit Sub
            End If

            ' The grid binds to the table's default view, so it shows the rows dt holds.
            LogGridView.ItemsSource = dt.DefaultView
        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseNotFoundMessage()
        End Try
    End Sub

    ''' <summary>
    ''' Builds one "label: value" line per criterion, using the localized word for All when a
    ''' criterion is off. Returns an empty string when report settings are not included.
    ''' </summary>
    Private Function GetReportSettings() As String
        If Not IncludeReportSettingsCheckBox.IsChecked Then
            Return String.Empty
        End If

        Dim sb As New StringBuilder
        Dim All As String = GetResource("All")

        'Include selected site names.
        Dim SiteNames As New List(Of String)

        For Each site As Site In SiteGridView.SelectedItems
            SiteNames.Add(site.Name)
        Next

        sb.AppendLine($"{GetResource("Sites")}: {String.Join(", ", SiteNames)}")

        'Include logs accross all sites.
        sb.Append($"{ResourceTools.LocalizationExtension.GetResource("IncludeSystemLogsAcrossAllSites", Nothing)}: ")

        If IncludeLogsAcrossSites.IsChecked Then
            sb.AppendLine(GetResource("Selected"))
        Else
            sb.AppendLine(GetResource("NotSelected"))
        End If

        'Include Date Range
        sb.Append($"{GetResource("DateRange")}: ")

        If DateRangeCheckBox.IsChecked = True Then
            ' The two dates are joined by the localized "To1" text in lower case.
            sb.AppendLine($"{FromDate.SelectedValue} {GetResource("To1").ToLower()} {ToDate.SelectedValue}")
        Else
            sb.AppendLine(All)
        End If

        'Include UpdatedBy
        sb.Append($"{ResourceTools.LocalizationExtension.GetResource("UpdatedBy", Nothing)}: ")

        If UpdatedByCheckBox.IsChecked Then
            ' The line shows the selected principal's ToString text.
            sb.AppendLine(Me.UpdatedByComboBox.SelectedValue.ToString)
        Else
            sb.AppendLine(All)
        End If

        'Include Action
        sb.Append($"{ResourceTools.LocalizationExtension.GetResource("Action", Nothing)}: ")

        If ActionCheckBox.IsChecked = True Then
            ' SelectedValue is late-bound here, and its EnumValue is turned into localized enum
            ' text.
            sb.AppendLine(GetEnumResource(ActionComboBox.SelectedValue.EnumValue))
        Else
            sb.AppendLine(All)
        End If

        'Include Type
        sb.Append($"{GetResource("Type")}: ")

        If TypeCheckBox.IsChecked = True Then
            sb.AppendLine(GetEnumResource(TypeComboBox.SelectedValue))
        Else
            sb.AppendLine(All)
        End If

        'Include Name
        sb.Append($"{GetResource("Name")}: ")

        If NameCheckBox.IsChecked = True Then
            sb.AppendLine(NameTextBox.Text)
        Else
            sb.AppendLine(All)
        End If

        'Include Action Details
        sb.Append($"{ResourceTools.LocalizationExtension.GetResource("ActionDetails", Nothing)}: ")

        If ActionDetailsCheckBox.IsChecked = True Then
            sb.AppendLine(ActionDetailsTextBox.Text)
        Else
            sb.AppendLine(All)
        End If

        'Include Workstation
        sb.Append($"{ResourceTools.LocalizationExtension.GetResource("Workstation", Nothing)}: ")

        If WorkstationCheckBox.IsChecked = True Then
            sb.AppendLine(WorkstationTextBox.Text)
        Else
            sb.AppendLine(All)
        End If

        'Include # of Records
        sb.AppendLine($"{ResourceTools.LocalizationExtension.GetResource("MaxDisplayedEntries", Nothing)}: {MaxComboBox.SelectedItem.Content}")

        Return sb.ToString
    End Function

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not Valvivio.DAL.DbExtensions.DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()

            Exit Sub
        End If

        ' An empty grid means no successful search since the last clear, so there is nothing to
        ' report.
        If LogGridView.Items.Count = 0 Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("PleaseSearchForSystemLogEntries", Nothing), Title), Title)

            Exit Sub
        End If

        Dim ReportSettings As String = String.Empty
        Dim ShowReportSettings As Boolean = False

        ' The settings text is built only when the user asks for it, and the viewer receives the
        ' matching flag.
        If IncludeReportSettingsCheckBox.IsChecked = True Then
            ShowReportSettings = True
            ReportSettings = GetReportSettings
        End If

        Try
            Dim RVW As New ValvivioDialogWindow
            RVW.Title = CStr(ResourceTools.LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
            ' The viewer gets the table from the last search. ShowDialog blocks until the
            ' maximized window closes.
            RVW.Content = New ReportViewerPage(dt, ShowReportSettings, ReportSettings)
            RVW.WindowStartupLocation = WindowStartupLocation.CenterOwner
            RVW.WindowState = WindowState.Maximized
            RVW.ShowDialog()
        Catch ex As ValvivioDatabaseConnectionLostException
            DisplayDatabaseConnectionRunFailMessage()
        End Try
    End Sub

#End Region 'Button Clicks

#End Region 'Event Handlers

End Class
