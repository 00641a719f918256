' Lists a site's doors and opens a door access report for the ones chosen. Loading the page or
' changing the site runs GetBestDoors, which binds the table from CreateReport.GetBestDoors and
' stores its row count in ReportBestDoorNumber. The run button compares the selection count with
' that stored count to decide which door IDs to pass to ReportViewerPage, shown in a maximized
' modal dialog.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Animation
Imports SolusCommunicationLibrary
Imports Valvivio.ResourceTools
Imports Valvivio.DAL

Partial Public Class BestDoorAccessReport
    Inherits Page

    ''' <summary>
    ''' Holds the row count of the last bound door table, and is reset to 0 whenever the grid is
    ''' cleared.
    ''' </summary>
    Private ReportBestDoorNumber As Integer

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub BestDoorAccessReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        SiteComboBox.SelectedIndex = 0
        GetBestDoors()
        RunReportButton.Focus()
    End Sub

    Private Sub SiteComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        GetBestDoors()
    End Sub

    Private Sub GetBestDoors()
        ' The grid check lets the handler run safely while the page's controls are still being set
        ' up.
        If SiteComboBox.SelectedItem Is Nothing OrElse BestDoorGridView Is Nothing Then Exit Sub

        ReportBestDoorNumber = 0
        BestDoorGridView.ItemsSource = Nothing
        Dim TheSite As Site = DirectCast(SiteComboBox.SelectedItem, Site)

        If TheSite Is Nothing Then Exit Sub

        Using New WaitCursor
            Dim Table As DataTable = CreateReport.GetBestDoors(TheSite, "BestDoorAccessReport")
            BestDoorGridView.ItemsSource = Table
            ReportBestDoorNumber = Table.Rows.Count
        End Using
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' The connection is checked before roles and selection, so an unreachable database is
        ' reported first.
        If Not DatabaseState.CanConnect() Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        ElseIf Not ValvivioPrincipal.IsInAllRoles("CanRunReports", "View-People", "View-TimeZones", "View-Groups") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport"), Title), Title)
        Else
            Dim SelectedSite As Site = DirectCast(SiteComboBox.SelectedItem, Site)

            If SelectedSite Is Nothing Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            ElseIf BestDoorGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectBestDoor"), Title)
            Else
                Try
                    Dim SelectedDoorIDs As New List(Of Guid)

                    ' When every row is selected, the list stays empty; for example, with 5 doors,
                    ' 3 selected send 3 IDs, while all 5 selected send none.
                    If BestDoorGridView.SelectedItems.Count <> ReportBestDoorNumber Then
                        For Each SelectedItem As DataRowView In BestDoorGridView.SelectedItems
                            SelectedDoorIDs.Add(CType(SelectedItem("ID"), Guid))
                        Next
                    End If

                    Dim DialogWindow As New ValvivioDialogWindow() With {
                        .Title = GetResource("ValvivioAuroraReportViewer"),
                        .Content = New ReportViewerPage(SelectedSite, SelectedDoorIDs),
                        .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                        .WindowState = WindowState.Maximized
                    }

                    DialogWindow.ShowDialog()
                Catch exConnectionLost As ValvivioDatabaseConnectionLostException
                    HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
                End Try
            End If
        End If
    End Sub

End Class
