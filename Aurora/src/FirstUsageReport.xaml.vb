' A WPF page where the user picks a site, picks one reader from that site's readers, and sets a
' time window, then either views the first-usage report in a maximized dialog or exports it to a
' CSV file that is then opened. Changing the site reloads the reader grid through GetReaders, and
' each date-mode radio button resets the date controls to a full-day default. Both buttons first
' call ParametersCorrect, whose last step, DatesOK, writes the StartReport and EndReport fields
' that the handlers then read. A lost database connection during either action shows a reconnect
' message instead of failing.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Printing
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports Valvivio.Controls
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Controls

Public Class FirstUsageReport
    ''' <summary>
    ''' StartReport and EndReport are written only by DatesOK, so they always hold the window from
    ''' the most recent validation that got that far.
    ''' </summary>
    Private StartReport As Date
    Private EndReport As Date

#Region "Constructors"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        FromTime.Culture = New CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString)
        ' A new CultureInfo built from the culture name is writable, so the time pattern can be
        ' changed here without touching the thread's own culture.
        FromTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt" 'set a 12 hour format
        ' Each time picker gets its own culture instance, so changing one pattern does not change
        ' the other.
        ToTime.Culture = New CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString)
        ToTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt" 'set a 12 hour format

    End Sub

#End Region

#Region "Page Load"

    Private Sub FirstUsageReport_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
        ' Default the reader group report type to 'Date Range'
        DateRangeRadioButton.IsChecked = True
        ' Checking the radio button raises Checked only when it was not already checked, so this
        ' explicit reset makes sure the defaults are set on every load.
        ResetReportDates()
        ReaderGridView.Focus() 'Set focus to grid so that items are selected even if user hasn't clicked anywhere first
    End Sub

    Private Sub ReaderGridView_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles ReaderGridView.Loaded
        ' The reader list is first filled when the grid loads, using whatever site is selected at
        ' that point.
        GetReaders()
    End Sub

#End Region

#Region "Site Combo"

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' SelectionChanged can fire while the XAML is still loading, before the grid field is set,
        ' so the reload is skipped until the grid exists.
        If Me.ReaderGridView IsNot Nothing Then
            GetReaders()
        End If
    End Sub

#End Region

#Region "Get Readers"

    ''' <summary>
    ''' Clears the grid before querying, so readers from the previous site never stay visible when
    ''' no site is selected or the query throws.
    ''' </summary>
    Private Sub GetReaders()
        'Clear readers grid while query runs
        ReaderGridView.ItemsSource = Nothing

        'Get selected site
        Dim selectedSite As Site = DirectCast(SiteComboBox.SelectedItem, Site)

        'If no site selected then simply clear readers grid
        If selectedSite Is Nothing Then
            Exit Sub
        End If

        ' The Using block disposes the WaitCursor even if the query throws, so the cursor is
        ' restored either way.
        Using New WaitCursor
            'Get readers for selected site
            Dim readers As DataTable = CreateReport.GetReaders("FirstUsageReport", New List(Of Guid) From {selectedSite.ID})

            'Update readers grid
            ReaderGridView.ItemsSource = readers
        End Using
    End Sub

#End Region

#Region "Date Range"

    Private Sub DateRangeRadioButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles DateRangeRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub OneDayRadioButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles OneDayRadioButton.Checked
        ResetReportDates()
    End Sub

    Private Sub LastDaysRadioButton_Checked(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles LastDaysRadioButton.Checked
        ResetReportDates()
    End Sub

    'Prevent user from typing in anything other than numbers
    Private Sub DayPicker_TextChanged(ByVal sender As Object, ByVal e As TextChangedEventArgs) Handles DayPicker.TextChanged
        ' Rebuilds the text from its digits only and moves the caret back once for each removed
        ' character that was before it. For example, "1a2" with the caret at 2 becomes "12" with
        ' the caret at 1.
        Dim stringBuilder As New StringBuilder
        Dim selectionStart As Integer = DayPicker.SelectionStart
        For Each c As Char In DayPicker.Text
            If Char.IsDigit(c) Then
                stringBuilder.Append(c)
            Else
                If DayPicker.SelectionStart > stringBuilder.Length Then selectionStart -= 1
            End If
        Next
        ' Setting Text raises TextChanged again, but the second pass finds nothing to remove, so
        ' it stops there.
        If stringBuilder.ToString <> DayPicker.Text Then
            DayPicker.Text = stringBuilder.ToString
            DayPicker.SelectionStart = selectionStart
        End If
    End Sub

    Private Sub ResetReportDates()
        ' The Checked handlers can run during InitializeComponent before these controls exist, so
        ' the reset waits until all of them are created.
        If DayPicker Is Nothing OrElse FromDateTime Is Nothing OrElse ToDateTime Is Nothing OrElse FromTime Is Nothing OrElse ToTime Is Nothing Then Exit Sub

        FromDateTime.IsEnabled = True
        ToDateTime.IsEnabled = True

        ' The integer 1 is converted to the text "1", so the last-days mode defaults to one day.
        ' The from and to dates default to today, and the times span the whole day from 00:00:00
        ' to 23:59:59.
        DayPicker.Text = 1
        FromDateTime.SelectedValue = Now()
        ToDateTime.SelectedValue = Now()
        FromTime.SelectedValue = DateTime.Parse("00:00:00")
        ToTime.SelectedValue = DateTime.Parse("23:59:59")

    End Sub

#End Region

#Region "Run Report"

    Private Sub RunReportButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles RunReportButton.Click
        If ParametersCorrect() Then

            ' Try running report
            Try

                ' The grid's items come from a DataTable, so the selected item is a row indexed by
                ' column name. ParametersCorrect has already made sure that something is selected,
                ' and only the single SelectedItem is used.
                Dim readerId As Guid = DirectCast(ReaderGridView.SelectedItem("ID"), Guid)
                Dim readerName As String = CStr(ReaderGridView.SelectedItem("Name"))

                ' Get window
                Dim valvivioDialogWindow As New ValvivioDialogWindow

                ' Set window properties
                valvivioDialogWindow.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing))
                ' The viewer gets the window that DatesOK computed during the ParametersCorrect
                ' call just above.
                valvivioDialogWindow.Content = New ReportViewerPage(readerId, readerName, StartReport, EndReport)
                valvivioDialogWindow.WindowStartupLocation = WindowStartupLocation.CenterOwner
                valvivioDialogWindow.WindowState = WindowState.Maximized

                ' Show window
                valvivioDialogWindow.ShowDialog()

            Catch ex As ValvivioDatabaseConnectionLostException
                ' Display database re-connect message
                DisplayDatabaseConnectionRunFailMessage()
            End Try

        End If
    End Sub

    Private Sub ExportReportButton_Click(sender As Object, e As RoutedEventArgs) Handles ExportReportButton.Click

        If ParametersCorrect() Then

            Try

                Dim readerId As Guid = DirectCast(ReaderGridView.SelectedItem("ID"), Guid)
                Dim readerName As String = CStr(ReaderGridView.SelectedItem("Name"))

                ' Create report
                Dim firstUsageReportDataTable As DataTable = CreateReport.FirstUsage(readerId, StartReport, EndReport)

                ' If report creation failed then exit
                If firstUsageReportDataTable Is Nothing Then
                    Exit Sub
                End If

                Try
                    ' Exports go into a folder named after the page title under My Documents. The
                    ' folder is created on first use.
                    Dim rootDirectory As String = $"{Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments)}\{Title}\"
                    If Not Directory.Exists(rootDirectory) Then Directory.CreateDirectory(rootDirectory)
                    ' The name is built from the title, the localized from and to words, and both
                    ' dates in yyyy-MM-dd form. StreamWriter overwrites an existing file, so
                    ' exporting the same range again replaces the earlier file.
                    Dim fileName As String = $"{rootDirectory} {Title} {LocalizationExtension.GetResource("From", Nothing).ToLower} {StartReport.ToString("yyyy-MM-dd")} {LocalizationExtension.GetResource("To1", Nothing).ToLower} {EndReport.ToString("yyyy-MM-dd")}.csv"
                    Dim headers As IEnumerable(Of String) = New String() {Utils.GetResource("Person"), Utils.GetResource("Credential"), Utils.GetResource("Date1")}
                    ' Column order matches the header order. ToTable with False keeps duplicate
                    ' rows and projects only these three columns in this order.
                    Dim columns() As String = {"PersonName", "Credential_Number", "DateTimeIn"}
                    Using dtAnother As DataTable = (New DataView(firstUsageReportDataTable)).ToTable(False, columns)
                        Using writer As New StreamWriter(fileName)
                            DataTableWriter.WriteDataTable(dtAnother, writer, True, headers)
                        End Using
                    End Using

                    ' Opens the CSV with whatever application the shell associates with the
                    ' extension.
                    Process.Start(fileName)
                Catch ex As Exception
                    DisplayExceptionMessage(CStr(LocalizationExtension.GetResource("ErrorDuringReportExport", Nothing)), Title, ex)
                End Try

            Catch ex As ValvivioDatabaseConnectionLostException
                ' Display database re-connect message
                DisplayDatabaseConnectionRunFailMessage()
            End Try

        End If

    End Sub

#End Region

#Region "Report paramaters and dates"

    ''' <summary>
    ''' Checks run in order, and the first failure shows its own message and returns False:
    ''' connection, permissions, reader selection, then dates. The report fields are therefore
    ''' updated only when every earlier check passes.
    ''' </summary>
    Private Function ParametersCorrect() As Boolean
        ' If user can't connect to the database then display message and exit
        If Not DatabaseState.CanConnect Then
            DisplayDatabaseConnectionRunFailMessage()
            Return False
        End If

        ' If user doesn't have permission to run report then display message and exit
        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People", "View-Credentials") Then
            DisplayErrorMessage(String.Format(LocalizationExtension.GetResource("NoPermissionToRunReport", Nothing), Title), Title)
            Return False
        End If

        ' If no readers selected then display message and exit
        If ReaderGridView.SelectedItems.Count = 0 Then
            DisplayErrorMessage(Utils.GetResource("PleaseSelectReader"), Title)
            Return False
        End If

        'check reports dates
        If Not DatesOK() Then
            Return False
        End If

        Return True
    End Function

    Private Function DatesOK() As Boolean
        'Set to from time to start of day and to day to end of day
        If DateRangeRadioButton.IsChecked = True Then
            'If from or to date or time is null then display message and exit
            If Not FromDateTime.SelectedDate.HasValue OrElse Not ToDateTime.SelectedDate.HasValue OrElse Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                Return False
            Else
                ' Takes the calendar day from the date picker and the hours, minutes and seconds
                ' from the time picker, so any time part held by the date picker is dropped.
                StartReport = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day,
                                    FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                EndReport = New DateTime(ToDateTime.SelectedDate.Value.Year, ToDateTime.SelectedDate.Value.Month, ToDateTime.SelectedDate.Value.Day,
                                    ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
            End If
        ElseIf LastDaysRadioButton.IsChecked = True Then
            'if user selects number of days, check days is entered and from and to times are entered
            If DayPicker.Text.ToString.Length = 0 Then
                DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
                Return False
            ElseIf Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                Return False
            Else
                Dim days As Integer
                ' The input holds digits only, so TryParse fails only on empty text or a value too
                ' large for Integer. The upper bound stops AddDays below from going earlier than
                ' DateTime.MinValue, where it would throw.
                If Not Integer.TryParse(DayPicker.Text, days) OrElse days > (Now() - DateTime.MinValue).TotalDays Then
                    DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
                    Return False
                End If
                ' Start is N days before today at the from time, and end is today at the to time.
                ' With 1 day and the default times, this covers from midnight yesterday to
                ' 23:59:59 today.
                Dim temp As DateTime = Now().AddDays(-days)
                StartReport = New DateTime(temp.Year, temp.Month, temp.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                EndReport = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
            End If
        ElseIf OneDayRadioButton.IsChecked = True Then
            'if user selects specific date, check date and from and to times are entered
            If Not FromDateTime.SelectedDate.HasValue OrElse Not ToDateTime.SelectedDate.HasValue OrElse Not FromTime.SelectedTime.HasValue OrElse Not ToTime.SelectedTime.HasValue Then
                DisplayErrorMessage(LocalizationExtension.GetResource("PleaseSelectReportDates", Nothing), Title)
                Return False
            Else
                ' In one-day mode, both bounds use the from date, and only the times differ.
                StartReport = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day,
                                     FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
                EndReport = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day,
                                     ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)
            End If
        Else
            'somehow none of the 3 radio buttons are selected
            Return False
        End If

        'Check if start date is greater than end date
        If StartReport > EndReport Then
            DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)
            Return False
        End If

        Return True
    End Function

#End Region

End Class
