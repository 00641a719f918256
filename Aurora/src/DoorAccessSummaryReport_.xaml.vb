' Runs a door-access summary report from a WPF page. Selecting sites reloads the reader grid with
' the readers for those sites. The user then picks readers and a time window in one of three
' modes: date range, one day, or last N days. The run button checks the connection, permission,
' selections and dates before opening a maximized modal dialog that hosts ReportViewerPage with
' the reader IDs and the from/to times. Loading the page and checking any mode radio button reset
' the date controls to today, 00:00:00 to 23:59:59, with a day count of 1.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports System.Text
Imports Valvivio.ResourceTools
Partial Public Class DoorAccessSummaryReport
    Inherits Page


    Public Sub New()

        'This call is required by the designer.
        InitializeComponent()
        ' Each picker gets its own CultureInfo built from the current culture's name. That
        ' instance is writable, so the 12-hour, with-seconds time pattern changes only this picker
        ' and not the thread's culture.
        CType(FromTime, RadDateTimePicker).Culture = New Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString())
        CType(FromTime, RadDateTimePicker).Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"
        CType(ToTime, RadDateTimePicker).Culture = New Globalization.CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString())
        CType(ToTime, RadDateTimePicker).Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"
        'Add any initialization code after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' UnselectAll before SelectAll makes sure SelectionChanged fires, so the reader grid fills for
    ''' all sites even if every site was already selected. ResetReportDates is called directly
    ''' because setting IsChecked raises no Checked event when the button is already checked.
    ''' </summary>
    Private Sub DoorAccessSummaryReport_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        ReportTabControl.SelectedIndex = 0
        SiteGridView.UnselectAll()
        SiteGridView.SelectAll()
        DateRangeRadioButton.IsChecked = True
        ResetReportDates()
        RunReportButton.Focus()
    End Sub


    ''' <summary>
    ''' The reader grid is cleared first, so an empty site selection leaves it empty rather than
    ''' showing readers from the previous selection.
    ''' </summary>
    Private Sub SiteGridView_SelectionChanged(ByVal sender As System.Object, ByVal e As Telerik.Windows.Controls.SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
        Me.ReaderGridView.ItemsSource = Nothing
        If SiteGridView.SelectedItems.Count = 0 Then
            Exit Sub
        End If
        Using New WaitCursor
            Dim siteList As New List(Of Guid)
            For Each item As Site In SiteGridView.SelectedItems
                siteList.Add(item.ID)
            Next
            ' GetReaders is queried with the report's name and the selected site IDs while the
            ' wait cursor is shown; Using restores the cursor even if the query throws.
            Dim readerList As DataTable = CreateReport.GetReaders("DoorAccessSummaryReport", siteList)
            Me.ReaderGridView.ItemsSource = readerList
        End Using
    End Sub

    Private Sub DateRangeRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles DateRangeRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub OneDayRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OneDayRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub LastDaysRadioButton_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles LastDaysRadioButton.Checked
        ResetReportDates()
    End Sub

    ''' <summary>
    ''' Keeps only digits in the day count while holding the caret in place. Example: text "1a2"
    ''' with the caret at 3. The 'a' is dropped and, because the caret lies past it, i drops to 2.
    ''' The text becomes "12" with the caret still after the '2'. Setting Text raises this handler
    ''' again, but that pass finds only digits and changes nothing.
    ''' </summary>
    Private Sub DayPicker_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles DayPicker.TextChanged
        Dim builder As New StringBuilder()
        Dim i As Integer = Me.DayPicker.SelectionStart
        For Each c As Char In Me.DayPicker.Text
            If Char.IsDigit(c) Then
                builder.Append(c)
            ElseIf Me.DayPicker.SelectionStart > builder.Length Then
                i -= 1
            End If
        Next
        If builder.ToString() <> Me.DayPicker.Text Then
            Me.DayPicker.Text = builder.ToString()
            Me.DayPicker.SelectionStart = i
        End If
    End Sub

    ''' <summary>
    ''' The null check skips the reset while any of these controls is still Nothing, for example if
    ''' a Checked handler fires before every named control is assigned.
    ''' </summary>
    Private Sub ResetReportDates()
        If Not DayPicker Is Nothing AndAlso Not FromDateTime Is Nothing AndAlso Not ToDateTime Is Nothing AndAlso Not FromTime Is Nothing AndAlso Not ToTime Is Nothing Then
            FromDateTime.IsEnabled = True
            ToDateTime.IsEnabled = True
            ' The integer 1 is assigned to a String property through implicit conversion, giving
            ' "1".
            DayPicker.Text = 1
            FromDateTime.SelectedValue = Now
            ToDateTime.SelectedValue = Now
            ' Parsing a time-only string yields today's date at that time; only the time part is
            ' read from these pickers.
            FromTime.SelectedValue = DateTime.Parse("00:00:00")
            ToTime.SelectedValue = DateTime.Parse("23:59:59")

        End If

    End Sub

    Private Sub RunReportButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles RunReportButton.Click

        ' The guards run in order: connection, role, site selection, reader selection. Each shows
        ' its own message and stops.
        If Not DAL.DbExtensions.DatabaseState.CanConnect Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            Exit Sub
        End If

        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") Then
            HelperFunctions.DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport"), Me.Title), Me.Title)
            Exit Sub
        End If

        If SiteGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectSite"), Me.Title)
            Exit Sub
        End If

        If ReaderGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectReaders"), Me.Title)
            Exit Sub
        End If

        Dim reportFromDate As DateTime
        Dim reportToDate As DateTime
        Try

            ' Select Case True takes the first mode whose radio button is checked. If none is
            ' checked, the Case Else returns without running a report.
            Select Case True

                Case DateRangeRadioButton.IsChecked
                    If Not FromDateTime.SelectedDate.HasValue OrElse Not ToDateTime.SelectedDate.HasValue OrElse Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                        Windows.MessageBox.Show(LocalizationExtension.GetResource("PleaseSelectReportDates"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else
                        reportFromDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                        reportToDate = New DateTime(ToDateTime.SelectedDate.Value.Year, ToDateTime.SelectedDate.Value.Month, ToDateTime.SelectedDate.Value.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
                    End If

                Case LastDaysRadioButton.IsChecked

                    If DayPicker.Text.ToString.Length = 0 Then
                        Windows.MessageBox.Show(GetResource("PleaseEnterNumberOfDays"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    End If

                    If Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                        Windows.MessageBox.Show(LocalizationExtension.GetResource("PleaseSelectReportDates"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub

                    Else
                        Dim days As Integer
                        ' The upper bound keeps Now.AddDays(-days) from going below
                        ' DateTime.MinValue. The digit filter already rules out negative input.
                        If Not Integer.TryParse(Me.DayPicker.Text, days) OrElse days > (Now - DateTime.MinValue).TotalDays Then
                            Windows.MessageBox.Show(GetResource("PleaseEnterNumberOfDays"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                            Exit Sub
                        End If
                        ' Example: days = 7 gives a start 7 days before today at FromTime and an
                        ' end of today at ToTime.
                        Dim dateresults As DateTime = Now.AddDays(-days)
                        reportFromDate = New DateTime(dateresults.Year, dateresults.Month, dateresults.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                        reportToDate = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
                    End If

                ' One-day mode takes FromDateTime's date for both ends and uses ToDateTime only to
                ' require that it has a value.
                Case OneDayRadioButton.IsChecked
                    If Not FromDateTime.SelectedDate.HasValue OrElse Not ToDateTime.SelectedDate.HasValue OrElse Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                        Windows.MessageBox.Show(LocalizationExtension.GetResource("PleaseSelectReportDates"), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
                        Exit Sub
                    Else
                        reportFromDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                        reportToDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
                    End If


                Case Else

                    Return

            End Select

            ' This catches cases such as one day with FromTime 18:00:00 and ToTime 08:00:00, or a
            ' range whose end date is before its start date.
            If reportFromDate > reportToDate Then
                HelperFunctions.DisplayErrorMessage(GetResource("FromDateGreaterThanToDate"), Me.Title)
                Exit Sub
            End If

            Dim sites As New List(Of Guid)
            For Each item As Site In SiteGridView.SelectedItems
                sites.Add(item.ID)
            Next

            Dim readers As New List(Of Guid)
            ' The reader grid is bound to a DataTable, so its selected items are DataRowViews; the
            ' "ID" column value is converted to Guid when added.
            For Each row As DataRowView In ReaderGridView.SelectedItems
                readers.Add(row("ID"))
            Next

            ' ShowDialog blocks until the report viewer closes, so the page stays inactive while
            ' the report is open.
            Dim ReportView As New ValvivioDialogWindow
            ReportView.Title = LocalizationExtension.GetResource("ValvivioAuroraReportViewer")
            ReportView.Content = New ReportViewerPage(readers, reportFromDate, reportToDate)
            ReportView.WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner
            ReportView.WindowState = WindowState.Maximized
            ReportView.ShowDialog()

        Catch ex As ValvivioDatabaseConnectionLostException
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        End Try


    End Sub

End Class
