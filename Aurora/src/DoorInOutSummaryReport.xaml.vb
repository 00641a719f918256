' Collects the parameters for a door in/out summary report and opens the result in a modal report
' viewer. Selecting sites loads that site's readers into an In grid and an Out grid. The radio
' buttons choose how the start and end times are built from the date, time and day-count controls.
' The Run button validates everything in order, turns the chosen mode into a start and end
' DateTime, gathers the selected reader IDs and passes them to a ReportViewerPage.
Imports System.Globalization
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Media.Animation
Imports Telerik.Windows
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Valvivio.DAL
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class DoorInOutSummaryReport

  Public Sub New()

    InitializeComponent()

    ' A new CultureInfo built from the current culture's name is writable, so each picker can get
    ' a 12-hour pattern with seconds without changing the thread's own culture.
    FromTime.Culture = New CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString())
    FromTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

    ToTime.Culture = New CultureInfo(System.Threading.Thread.CurrentThread.CurrentCulture.ToString())
    ToTime.Culture.DateTimeFormat.ShortTimePattern = "hh:mm:ss tt"

  End Sub

  Private Sub DoorInOutSummaryReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

    ReportTabControl.SelectedIndex = 0

    ' Clearing first makes SelectAll a real change, so SelectionChanged runs and both reader grids
    ' are filled on every load.
    SiteGridView.UnselectAll()
    SiteGridView.SelectAll()

    ' Checking the button raises its Checked handler, which resets the dates; the call below still
    ' resets them if the button was already checked.
    DateRangeRadioButton.IsChecked = True

    ResetReportDates()

    RunReportButton.Focus()

  End Sub

  Private Sub SiteGridView_SelectionChanged(sender As Object, e As SelectionChangeEventArgs) Handles SiteGridView.SelectionChanged
    ' Update the Reader lists

    ReaderInGridView.ItemsSource = Nothing
    ' Both grids are cleared before anything else, so deselecting every site leaves them empty
    ' rather than stale.
    ReaderOutGridView.ItemsSource = Nothing

    If SiteGridView.SelectedItems.Count = 0 Then

      Exit Sub

    End If

    Using New WaitCursor()

      Dim lSiteList = New List(Of Guid)()

      For Each lSite As Site In SiteGridView.SelectedItems

        lSiteList.Add(lSite.ID)

      Next

      ' One query covers all selected sites; rows with Direction 0 feed the In grid and rows with
      ' Direction 1 the Out grid, and rows with any other value appear in neither.
      Dim lDataTable As DataTable = CreateReport.GetReaders("DoorInOutSummaryReport", lSiteList)

      ReaderInGridView.ItemsSource = lDataTable.Select("Direction = 0")
      ReaderOutGridView.ItemsSource = lDataTable.Select("Direction = 1")

    End Using

  End Sub

  Private Sub DateRangeRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles DateRangeRadioButton.Checked
    ResetReportDates()
  End Sub

  Private Sub OneDayRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles OneDayRadioButton.Checked
    ResetReportDates()
  End Sub

  Private Sub LastDaysRadioButton_Checked(sender As Object, e As RoutedEventArgs) Handles LastDaysRadioButton.Checked
    ResetReportDates()
  End Sub

  ''' <summary>
  ''' Strips every non-digit while keeping the caret in place. For example, "1a2" with the caret at
  ''' 3 becomes "12" with the caret at 2. Setting Text raises this handler again, but the text is
  ''' then all digits and is left alone.
  ''' </summary>
  Private Sub DayPicker_TextChanged(sender As Object, e As TextChangedEventArgs) Handles DayPicker.TextChanged

    Dim lSb = New StringBuilder()
    Dim lStart As Int32 = DayPicker.SelectionStart

    For Each c As Char In DayPicker.Text

      If Char.IsDigit(c) Then

        lSb.Append(c)

      Else
        If DayPicker.SelectionStart > lSb.Length Then

          lStart -= 1

        End If
      End If

    Next

    If lSb.ToString() <> DayPicker.Text Then

      DayPicker.Text = lSb.ToString()
      DayPicker.SelectionStart = lStart

    End If

  End Sub

  ''' <summary>
  ''' Returns early while any of these controls is still Nothing, so a Checked event raised before
  ''' they all exist does nothing.
  ''' </summary>
  Private Sub ResetReportDates()

    If DayPicker Is Nothing OrElse
       FromDateTime Is Nothing OrElse
       ToDateTime Is Nothing OrElse
       FromTime Is Nothing OrElse
       ToTime Is Nothing Then

      Exit Sub

    End If

    FromDateTime.IsEnabled = True
    ToDateTime.IsEnabled = True
    ' Every mode switch resets to one day and today, from 00:00:00 to 23:59:59, which discards
    ' earlier entries. Setting the text also runs DayPicker_TextChanged.
    DayPicker.Text = 1
    FromDateTime.SelectedValue = Now
    ToDateTime.SelectedValue = Now
    ' Parsing a time-only string gives today's date with that time; only the time part is read
    ' back later, through SelectedTime.
    FromTime.SelectedValue = DateTime.Parse("00:00:00")
    ToTime.SelectedValue = DateTime.Parse("23:59:59")
  End Sub

  ''' <summary>
  ''' Checks run in this order, and the first failure shows its message and returns False:
  ''' connection, permission, a site, at least one In and one Out reader, then the size limit.
  ''' </summary>
  Private Function ParametersCorrect() As Boolean

    If DbExtensions.DatabaseState.CanConnect = False Then

      HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

      Return False

    End If

    ' Check permission
    If CType(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") = False Then
      HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport", Nothing), Title), Title)
      Return False
    End If

    ' Check Site is selected.
    If SiteGridView.SelectedItems.Count = 0 Then
      HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
      Return False
    End If

    ' Check at least one In and one Out Reader selected.
    If ReaderInGridView.SelectedItems.Count = 0 OrElse ReaderOutGridView.SelectedItems.Count = 0 Then
      HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectInAndOutReader", Nothing), Title)
      Return False
    End If

    ' The limit counts sites and readers together. For example, 10 sites, 1500 In and 600 Out
    ' readers give 2110, which is rejected; exactly 2000 passes.
    Dim lTotal As Int32 = SiteGridView.SelectedItems.Count + ReaderInGridView.SelectedItems.Count + ReaderOutGridView.SelectedItems.Count

    If lTotal > 2000 Then

      HelperFunctions.DisplayErrorMessage(String.Format(GetResource("ReportParametersWarning", Nothing), lTotal), Title)
      Return False

    End If

    Return True

  End Function

  Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

    If ParametersCorrect() = False Then

      Exit Sub

    End If

    Dim lStartDate As DateTime
    Dim lEndDate As DateTime

    Try

      If DateRangeRadioButton.IsChecked = True Then

        If FromDateTime.SelectedDate Is Nothing OrElse
           ToDateTime.SelectedDate Is Nothing OrElse
           FromTime.SelectedTime Is Nothing OrElse
           ToTime.SelectedTime Is Nothing Then

          HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectReportDates", Nothing), Title)

          Exit Sub

        End If

        ' Each end takes its calendar day from one picker and its time of day from a separate time
        ' picker.
        lStartDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
        lEndDate = New DateTime(ToDateTime.SelectedDate.Value.Year, ToDateTime.SelectedDate.Value.Month, ToDateTime.SelectedDate.Value.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)

      ElseIf LastDaysRadioButton.IsChecked = True Then

        If DayPicker.Text.ToString().Length = 0 Then

          HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
          Exit Sub

        End If

        If FromTime.SelectedTime Is Nothing OrElse
           ToTime.SelectedTime Is Nothing Then

          HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectReportDates", Nothing), Title)

          Exit Sub

        End If

        Dim lBackDays As DateTime

        Try

          ' A digit string too long for an Integer raises OverflowException, and a day count
          ' reaching before DateTime.MinValue raises ArgumentOutOfRangeException. Both end as the
          ' number-of-days message. For example, "3" on the 10th starts on the 7th at the From
          ' time and ends today at the To time.
          lBackDays = Now.AddDays(-CInt(DayPicker.Text))

        Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentOutOfRangeException

          HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseEnterNumberOfDays"), Title)
          Exit Sub

        End Try

        lStartDate = New DateTime(lBackDays.Year, lBackDays.Month, lBackDays.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
        lEndDate = New DateTime(Date.Now.Year, Date.Now.Month, Date.Now.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)

      ElseIf OneDayRadioButton.IsChecked = True Then

        If FromDateTime.SelectedDate Is Nothing OrElse
           ToDateTime.SelectedDate Is Nothing OrElse
           FromTime.SelectedTime Is Nothing OrElse
           ToTime.SelectedTime Is Nothing Then

          HelperFunctions.DisplayErrorMessage(GetResource("PleaseSelectReportDates", Nothing), Title)

          Exit Sub

        End If

        lStartDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, FromTime.SelectedTime.Value.Hours, FromTime.SelectedTime.Value.Minutes, FromTime.SelectedTime.Value.Seconds)
        ' One-day mode uses FromDateTime for both ends, so ToDateTime is ignored here.
        lEndDate = New DateTime(FromDateTime.SelectedDate.Value.Year, FromDateTime.SelectedDate.Value.Month, FromDateTime.SelectedDate.Value.Day, ToTime.SelectedTime.Value.Hours, ToTime.SelectedTime.Value.Minutes, ToTime.SelectedTime.Value.Seconds)

      Else

        ' With no mode checked, nothing is run and no message is shown.
        Exit Sub

      End If

      ' This catches, for example, one-day mode with From 18:00 and To 08:00.
      If lStartDate > lEndDate Then

        HelperFunctions.DisplayErrorMessage(Utils.GetResource("FromDateGreaterThanToDate"), Title)

        Exit Sub

      End If

      ' Get the readers to pass to the report.

      Dim lReaderList = New List(Of Guid)()

      ' The grid items are DataRows because the ItemsSource came from DataTable.Select. In and Out
      ' IDs go into one list, in and out order.
      For Each lRow As DataRow In ReaderInGridView.SelectedItems

        lReaderList.Add(lRow("ID"))

      Next

      For Each lRow As DataRow In ReaderOutGridView.SelectedItems

        lReaderList.Add(lRow("ID"))

      Next

      ' Create a new window to house the Control 
      Dim lDialog = New ValvivioDialogWindow()

      lDialog.Title = GetResource("ValvivioAuroraReportViewer", Nothing)

      ' The viewer receives only the time range and the reader IDs. ShowDialog blocks until it is
      ' closed.
      lDialog.Content = New ReportViewerPage(lStartDate, lEndDate, lReaderList)

      lDialog.WindowStartupLocation = WindowStartupLocation.CenterOwner

      lDialog.WindowState = WindowState.Maximized

      ' Run the Dialog
      lDialog.ShowDialog()

    Catch ex As ValvivioDatabaseConnectionLostException

      ' Only a lost database connection is handled here; any other exception leaves this method.
      HelperFunctions.DisplayDatabaseConnectionRunFailMessage()

    End Try

  End Sub

End Class
