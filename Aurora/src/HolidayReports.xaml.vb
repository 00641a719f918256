Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Public Class HolidayReports

    ''' <summary>
    ''' Holiday Reports Page Constructor
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.


        ' Default From and To Dates to Midnight of current day, with Default Range of Today and Next 7 Days Upcoming
        Dim defaultFromDate As DateTime
        Dim defaultToDate As DateTime
        Dim currentDate As DateTime = DateTime.Now
        defaultFromDate = New DateTime(currentDate.Year, currentDate.Month, currentDate.Day, 0, 0, 0)
        ' The default range covers 7 days, inside the 28-day limit of the date range report.
        defaultToDate = defaultFromDate.AddDays(7)

        FromDate.SelectedValue = defaultFromDate
        ToDate.SelectedValue = defaultToDate
    End Sub

    Private Sub HolidayReports_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Initialize drop down selections to first entries (Active Site and Upcoming Holidays, Next 7 Days Report)
        SiteComboBox.SelectedIndex = 0
        ' The Nothing check matches the guards in the SelectionChanged handlers, which can fire
        ' before the controls exist.
        If ReportComboBox IsNot Nothing Then ReportComboBox.SelectedIndex = 0

        ' Set Focus on Run Report Button (so keyboard users can run the report without using the mouse to click the button)
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' The grid starts with user selection off. Only the single holiday report turns it on.
    ''' </summary>
    Private Sub HolidayGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles HolidayGridView.Loaded
        ' Set AllowSelect = False. If "Select" selections are enabled in the report, then AllowSelect will be set to True.
        HolidayGridView.CanUserSelect = False
    End Sub

    Private Sub ReportComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ReportComboBox.SelectionChanged
        ' If ReportCombo is Nothing, the control hasn't been Initialized Yet, so we exit
        If ReportComboBox Is Nothing Then Exit Sub

        ' Set Include Past Holidays to Unchecked - Only Show Upcoming Holidays
        If IncludePastHolidays IsNot Nothing Then
            ' Past holidays may stay included only for the first report. Choosing any other report
            ' clears the box; a Nothing IsChecked counts as not checked.
            If ReportComboBox.SelectedIndex > 0 AndAlso IncludePastHolidays.IsChecked Then
                IncludePastHolidays.IsChecked = False
            End If
        End If

        ' If Holiday Grid Selection is Nothing, the control hasn't been Initialized Yet, so we exit
        If HolidayGridView Is Nothing Then Exit Sub

        ' Clear Selections
        HolidayGridView.UnselectAll()

        ' Set AllowSelect based on Selected Report Template
        If ReportComboBox.SelectedIndex = 1 Then
            ' Upcoming Holidays - Single Date Report -> Set AllowSelect to True and a Report for a Single Specified Date
            HolidayGridView.CanUserSelect = True
        Else
            ' AllowSelect = False. If "Select" selections are enabled in the report, then AllowSelect will be set to True.
            HolidayGridView.CanUserSelect = False
        End If

        ' If FromDate or ToDate is Nothing, the control hasn't been Initialized Yet, so we exit
        If FromDate Is Nothing OrElse ToDate Is Nothing Then Exit Sub

        ' For the date range report the grid selection always follows the dates, so it is rebuilt
        ' on every change of report or date.
        If ReportComboBox.SelectedIndex = 2 Then
            GetHolidaysInSelectedDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Date changes rebuild the selection only while the date range report is chosen.
    ''' </summary>
    Private Sub FromDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles FromDate.SelectionChanged
        ' If ReportCombo or FromDate are Nothing, the controls haven't been Initialized Yet, so we exit
        If ReportComboBox Is Nothing OrElse FromDate Is Nothing Then Exit Sub
        ' If ToDate is Nothing, the control hasn't been Initialized Yet, so we exit
        If ToDate Is Nothing Then Exit Sub

        If ReportComboBox.SelectedIndex = 2 Then
            GetHolidaysInSelectedDateRange()
        End If
    End Sub

    ''' <summary>
    ''' Same rule as FromDate: only the date range report reacts to a new date.
    ''' </summary>
    Private Sub ToDate_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles ToDate.SelectionChanged
        ' If ReportCombo or FromDate are Nothing, the controls haven't been Initialized Yet, so we exit
        If ReportComboBox Is Nothing OrElse FromDate Is Nothing Then Exit Sub
        ' If ToDate is Nothing, the control hasn't been Initialized Yet, so we exit
        If ToDate Is Nothing Then Exit Sub

        If ReportComboBox.SelectedIndex = 2 Then
            GetHolidaysInSelectedDateRange()
        End If
    End Sub

    Private Sub GetHolidaysInSelectedDateRange()
        ' Clear Selections
        HolidayGridView.UnselectAll()

        ' Both bounds are inclusive. A holiday with no UpcomingDate is never selected, because
        ' comparing Nothing gives Nothing, not True.
        For Each siteHoliday As SiteHoliday In HolidayGridView.Items
            ' Select all Upcoming Holidays within the Selected Date Range
            If siteHoliday.Holiday.UpcomingDate >= FromDate.SelectedDate AndAlso
                siteHoliday.Holiday.UpcomingDate <= ToDate.SelectedDate Then
                ' Add Holiday to Selection Collection
                HolidayGridView.SelectedItems.Add(siteHoliday)
            End If
        Next
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If DatabaseState.CanConnect Then
            Try
                ' The user must hold both roles. Missing either one stops the report before any
                ' other check.
                If Not ValvivioPrincipal.IsInAllRoles(New String() {"CanRunReports", "View-Holidays"}) Then
                    HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
                    Exit Sub
                End If

                ' Retrieve Currently Selected Site on the Main Screen
                If SiteComboBox.SelectedItem Is Nothing Then Exit Sub
                ' CType throws if the selected item is not a Site.
                Dim selectedSite = CType(SiteComboBox.SelectedItem, Site)
                Dim selectedReportIndex As Integer = ReportComboBox.SelectedIndex

                ' Retrieve Currently Selected Holiday, if it is Upcoming
                Dim selectedHolidayIDList As New List(Of Guid)

                ' These indexes follow the order of the ComboBoxItems in the XAML: 0 is next 7
                ' days, 1 is single holiday, 2 is date range. Reordering the items changes which
                ' report runs and which checks apply.
                Select Case selectedReportIndex
                    Case 0 ' Next 7 days Upcoming Holiday Report
                        ' Run Report -> No required Test
                    Case 1 ' Upcoming Holidays Single Holiday
                        ' Test To Ensure a Valid Upcoming Holiday has been Selected
                        ' Retrieve the Selected Upcoming Holidays
                        Dim selectedPastHoliday As Boolean = False
                        ' A holiday with no UpcomingDate counts as past and is left out of the
                        ' list. Past holidays are ignored when an upcoming one is also selected,
                        ' so exactly one upcoming holiday must remain.
                        For Each holiday As SiteHoliday In HolidayGridView.SelectedItems
                            If holiday.Holiday.UpcomingDate Is Nothing Then
                                selectedPastHoliday = True
                            Else
                                selectedHolidayIDList.Add(holiday.Holiday.ID)
                            End If
                        Next
                        If selectedHolidayIDList.Count = 0 Then
                            If selectedPastHoliday Then
                                HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectedAnUpcomingHoliday", Nothing), Title)
                            Else
                                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectHoliday"), Title)
                            End If
                            Exit Sub
                        ElseIf selectedHolidayIDList.Count > 1 Then
                            HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectDateRangeReport", Nothing), Title)
                            Exit Sub
                        End If
                    Case 2 ' Holiday within the selected date range
                        ' Test to see that FromDate is Less Than or Equal To ToDate
                        If FromDate.SelectedDate > ToDate.SelectedDate Then
                            HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
                            Exit Sub
                        End If

                        ' Ensure that Date Range is within 4 weeks (28 days) as per Rules of Report for Upcoming date range
                        Dim daysDifference As TimeSpan? = ToDate.SelectedValue - FromDate.SelectedValue
                        Dim maxDaysInRange As TimeSpan = TimeSpan.FromDays(28)
                        ' daysDifference is Nullable; if either date is empty the comparison
                        ' yields Nothing, which If treats as False, so the 28-day limit does not
                        ' stop the report. The limit uses the full date and time: From 00:00 to
                        ' 00:00 exactly 28 days later passes, and one minute more fails.
                        If daysDifference > maxDaysInRange Then
                            HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("ReportDateRangeIsGreaterThan4Weeks", Nothing), Title)
                            Exit Sub
                        End If

                        ' Selection is rebuilt from the current dates here, so the IDs sent follow
                        ' the date range and not any earlier grid selection.
                        GetHolidaysInSelectedDateRange()
                        For Each siteHoliday As SiteHoliday In HolidayGridView.SelectedItems
                            selectedHolidayIDList.Add(siteHoliday.Holiday.ID)
                        Next
                        If selectedHolidayIDList.Count = 0 Then
                            HelperFunctions.DisplayErrorMessage(LocalizationExtension.GetResource("ThereAreNoHolidaysInSelectedDateRange", Nothing), Title)
                            Exit Sub
                        End If
                    Case Else
                        Exit Sub
                End Select

                Dim reportViewer As New ValvivioDialogWindow With {.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing),
                                                                  .Content = New ReportViewerPage(selectedReportIndex,
                                                                                                  selectedSite,
                                                                                                  selectedHolidayIDList,
                                                                                                  IncludePastHolidays.IsChecked.Value,
                                                                                                  IncludeNA.IsChecked.Value),
                                                                  .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                                                                  .WindowState = WindowState.Maximized}
                ' ShowDialog blocks until the viewer is closed.
                reportViewer.ShowDialog()
            Catch ex As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            End Try
        Else
            ' The connection is tested before permissions and selections, so nothing else runs
            ' while the database is unreachable.
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End If

    End Sub

End Class

''' <summary>
''' Converts a "HolidayType" value to a ComboBox selection index by incrementing it by 1
''' </summary>
Class HolidayTypeConverter
    Implements IValueConverter

    ''' <summary>
    ''' Nothing maps to index 0, and every value is shifted up by one, so a HolidayType of 2 selects
    ''' index 3.
    ''' </summary>
    Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
        If value Is Nothing Then Return 0
        Return CInt(value) + 1
    End Function

    Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Return True
    End Function
End Class
