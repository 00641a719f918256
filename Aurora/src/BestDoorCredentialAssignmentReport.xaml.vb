Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data
Imports Telerik.Windows.Controls.Animation
Imports SolusCommunicationLibrary
Imports System.Threading
Imports Valvivio.ResourceTools
Imports Valvivio.DAL

Partial Public Class BestDoorCredentialAssignmentReport
    Inherits Page

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub BestDoorCredentialAssignmentReport_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Focus is set in Loaded rather than in the constructor, because a WPF element can only
        ' take keyboard focus once it is in the visual tree.
        RunReportButton.Focus()
    End Sub

    ''' <summary>
    ''' The checks run in order: connection, then both roles, then site selection; only when all
    ''' pass is the report viewer opened.
    ''' </summary>
    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        ' Connection is checked before roles, as on the other report pages.
        If Not DatabaseState.CanConnect() Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        ElseIf Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Doors") Then
            ' Reached when either CanRunReports or View-Doors is missing; the page Title fills the
            ' resource text and is also the message caption.
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport"), Title), Title)
        Else
            ' With no site selected, the run stops here and no dialog opens.
            If SiteGridView.SelectedItems.Count = 0 Then
                HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectSite"), Title)
            Else
                ' Only one site is passed; SelectedItem is the first selected row.
                Dim SelectedSite As Site = TryCast(SiteGridView.SelectedItem, Site)

                ' Catches a connection loss raised while building the viewer page or while it is
                ' shown.
                Try
                    ' The viewer page receives only the site; unlike a door list, no further
                    ' filter is passed from this page.
                    Dim DialogWindow As New ValvivioDialogWindow() With {
                        .Title = GetResource("ValvivioAuroraReportViewer"),
                        .Content = New ReportViewerPage(SelectedSite),
                        .WindowStartupLocation = WindowStartupLocation.CenterOwner,
                        .WindowState = WindowState.Maximized
                    }

                    ' ShowDialog blocks, so this handler returns only after the viewer window
                    ' closes.
                    DialogWindow.ShowDialog()
                Catch exConnectionLost As ValvivioDatabaseConnectionLostException
                    ' A lost connection shows the same message as the up-front connection check.
                    HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
                End Try
            End If
        End If
    End Sub

End Class
