Imports System.Threading
Imports Valvivio.ResourceTools

''' <summary>
''' Gateway information report page (MainWindow's gatewayInformationReportPage): lists the gateways
''' (ApplicationSettings.Gateways) and shows the gateway information report of the selected ones
''' in the report viewer.
''' </summary>
Partial Public Class GatewayInformationReportPage
    Inherits Page

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub GatewayInformationReportPage_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        If Not DatabaseState.CanConnect() Then Return
        Using New WaitCursor
            GatewayGridView.ItemsSource = ApplicationSettings.Gateways.Where(Function(g) g.IsGateway).ToList()
        End Using
        RunReportButton.Focus()
    End Sub

    Private Sub RunReportButton_Click(sender As Object, e As RoutedEventArgs) Handles RunReportButton.Click
        If Not DatabaseState.CanConnect() Then
            HelperFunctions.DisplayDatabaseConnectionRunFailMessage()
        ElseIf Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("CanRunReports") OrElse Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("View-Gateways") Then
            HelperFunctions.DisplayErrorMessage(String.Format(GetResource("NoPermissionToRunReport"), Title), Title)
        ElseIf GatewayGridView.SelectedItems.Count = 0 Then
            HelperFunctions.DisplayErrorMessage(Utils.GetResource("PleaseSelectGateway"), Title)
        Else
            Try
                Dim DialogWindow As New ValvivioDialogWindow() With {
                    .Title = GetResource("ValvivioAuroraReportViewer"),
                    .Content = New ReportViewerPage(GatewayGridView.SelectedItems.Cast(Of Gateway)().ToList()),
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
