' Shows the rows of ConnectionsDataTable in a data grid once the window loads.
Imports System.Windows

''' <summary>
''' Interaction logic for SoftwareConnections.xaml
''' </summary>
Partial Public Class SoftwareConnections : Inherits Window

    ''' <summary>
    ''' Must be assigned before the window loads, since the Loaded handler reads its DefaultView.
    ''' </summary>
    Friend ConnectionsDataTable As System.Data.DataTable

    Private Sub SoftwareConnections_Loaded(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        SoftwareConnectionsDataGrid.ItemsSource = ConnectionsDataTable.DefaultView
    End Sub
End Class
