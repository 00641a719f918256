' Refreshes the permission-driven parts of the intrusion setup view when it loads. The Loaded
' handler calls one refresh routine, which forces each binding to re-read its source. That routine
' covers the visibility of the info, zones, partitions and users tabs and the enabled state of
' each generated row in the zone, partition and user grids.
Imports System.Windows
Imports System.Windows.Threading
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView
Imports Telerik.Windows.Data

Partial Public Class IntrusionSetup

    Private Sub IntrusionSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' UpdateTarget pushes the current source value into the target property, so the view picks up
    ''' permission values that changed without a change notification. Elements with no binding on
    ''' the property are skipped by the null checks.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'tabbar tabs
        If ICUInfoTab.GetBindingExpression(UIElement.IsVisibleProperty) IsNot Nothing Then
            ICUInfoTab.GetBindingExpression(UIElement.IsVisibleProperty).UpdateTarget()
        End If

        If ICUZonesTab.GetBindingExpression(UIElement.IsVisibleProperty) IsNot Nothing Then ICUZonesTab.GetBindingExpression(UIElement.IsVisibleProperty).UpdateTarget()

        'icu zone grid
        Dim itemsSource = TryCast(ICUZonesGrid.ItemsSource, System.Collections.IEnumerable)
        ' A grid whose ItemsSource is not an IEnumerable, or is null, is left untouched.
        If itemsSource IsNot Nothing Then
            For Each item In itemsSource
                ' ContainerFromItem gives Nothing for items whose rows are not generated, such as
                ' virtualized off-screen rows, so only realized rows are refreshed.
                Dim row As GridViewRow = TryCast(ICUZonesGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        'icu partition tab
        If ICUPartitionsTab.GetBindingExpression(UIElement.IsVisibleProperty) IsNot Nothing Then ICUPartitionsTab.GetBindingExpression(UIElement.IsVisibleProperty).UpdateTarget()

        'icu partition grid
        Dim itemsSource2 = TryCast(ICUPartitionsGrid.ItemsSource, System.Collections.IEnumerable)
        If itemsSource2 IsNot Nothing Then
            For Each item In itemsSource2
                ' Same per-row refresh as the zone grid, applied to partition rows.
                Dim row As GridViewRow = TryCast(ICUPartitionsGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    If row.GetBindingExpression(UIElement.IsEnabledProperty) IsNot Nothing Then row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If

        'icu user tab
        If ICUUsersTab.GetBindingExpression(UIElement.IsVisibleProperty) IsNot Nothing Then ICUUsersTab.GetBindingExpression(UIElement.IsVisibleProperty).UpdateTarget()

        'icu user grid
        Dim itemsSource3 = TryCast(ICUUsersGrid.ItemsSource, System.Collections.IEnumerable)
        If itemsSource3 IsNot Nothing Then
            For Each item In itemsSource3
                ' Same per-row refresh, applied to user rows.
                Dim row As GridViewRow = TryCast(ICUUsersGrid.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    If row.GetBindingExpression(UIElement.IsEnabledProperty) IsNot Nothing Then row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

End Class
