' Shows credential history rows filtered by an optional site and number, and opens a report viewer
' for a chosen row. Changing the site or the number text calls Search, which clears the grid and
' binds the table from CreateReport.GetBestNumber. The run button checks roles and selection, then
' passes one row's number, ID and name to a ReportViewerPage in a maximized modal dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Animation
Imports SolusCommunicationLibrary
Imports Valvivio.ResourceTools

Partial Public Class BestCredentialHistoryReport
    Inherits Page

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub BestCredentialHistoryReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SiteComboBox.SelectedIndex = 0
        SiteComboBox.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        Search()
    End Sub

    Private Sub BestNumberTextBox_PreviewTextInput(sender As Object, e As TextCompositionEventArgs) Handles BestNumberTextBox.PreviewTextInput
        ' Marking the event handled discards any text that HelperFunctions.IsNumericOnly rejects,
        ' so that text never reaches the box.
        e.Handled = Not HelperFunctions.IsNumericOnly(e.Text)
    End Sub
    Private Sub BestNumberTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles BestNumberTextBox.TextChanged
        Search()
    End Sub

    Private Sub Search()
        ' Because the grid is cleared first, it stays empty when the lookup returns Nothing.
        ReportGridView.ItemsSource = Nothing

        Using New WaitCursor
            Dim SiteID As Guid = Guid.Empty

            ' Index 0 leaves SiteID as Guid.Empty, and any later entry supplies that site's ID.
            If SiteComboBox.SelectedIndex > 0 Then
                SiteID = DirectCast(SiteComboBox.SelectedItem, Valvivio.Site).ID
            End If

            ' The value stays -1 when the box is blank, and also when conversion fails, because
            ' the catch does not reset it.
            Dim BestNumber As Integer = -1
            If Not String.IsNullOrWhiteSpace(BestNumberTextBox.Text) Then
                Try
                    ' This relies on implicit string-to-Integer conversion, so "12" gives 12,
                    ' while a number outside Integer range throws and is reported.
                    BestNumber = BestNumberTextBox.Text
                Catch ex As Exception
                    HelperFunctions.DisplayErrorMessage(Utils.GetResource("ProvideNumberValue"), Title)
                End Try
            End If

            Dim Table As DataTable = CreateReport.GetBestNumber(SiteID, BestNumber)

            ' Exit Sub still disposes the WaitCursor, because it leaves through the Using block.
            If Table Is Nothing Then Exit Sub
            ReportGridView.ItemsSource = Table.DefaultView
            ReportGridView.UnselectAll()
        End Using
    End Sub


    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click

        If Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People", "View-Credentials") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport"), Title), Title)
        ElseIf ReportGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectPeople"), Title)
        Else
            Try
                Dim SelectedBestNumber As Integer
                Dim SelectedID As Guid
                Dim SelectedName As String = String.Empty

                ' Each pass overwrites all three values, so with several rows selected, the last
                ' row iterated supplies them.
                For Each SelectedRow As DataRowView In ReportGridView.SelectedItems
                    SelectedBestNumber = SelectedRow.Row("BestNumber")
                    SelectedID = SelectedRow.Row("ID")
                    SelectedName = SelectedRow.Row("Name")
                Next

                Dim DialogWindow As New ValvivioDialogWindow() With {
                    .Title = GetResource("ValvivioAuroraReportViewer"),
                    .Content = New ReportViewerPage(SelectedBestNumber, SelectedID, SelectedName),
                    .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                    .WindowState = WindowState.Maximized
                }

                DialogWindow.ShowDialog()
            Catch exConnectionLost As ValvivioDatabaseConnectionLostException
                HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
            End Try
        End If
    End Sub

End Class
