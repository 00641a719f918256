Imports System.Windows

Public Class ElevatorBankSetup
    Inherits System.Windows.Controls.UserControl

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
    End Sub


#Region "Rad Controls"

    Friend ReadOnly Property SelectedECU As ECU
        Get
            Return ElevatorPanelsListing.SelectedItem
        End Get
    End Property

    Private Sub ElevatorBankSetup_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Binding targets are re-read so the permission-based enabled and visibility state is current.
    ''' These elements are expected to have those bindings.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'Force the permissions to load
        Me.ElevatorBankNameDockPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
        Me.ViewFloors.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
        Dim items As IEnumerable
        Dim container As Telerik.Windows.Controls.GridView.GridViewRow
        items = TryCast(FloorsGridView.ItemsSource, IEnumerable)
        If items IsNot Nothing Then
            For Each obj As Object In items
                ' Only rows with a generated container are refreshed, and items without one are
                ' skipped.
                container = TryCast(FloorsGridView.ItemContainerGenerator.ContainerFromItem(obj), Telerik.Windows.Controls.GridView.GridViewRow)
                If container IsNot Nothing Then
                    container.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If


    End Sub

    ''' <summary>
    ''' Selects a panel and shows its details
    ''' </summary>
    ''' <param name="selectedPanel">The panel to show</param>
    Friend Sub ShowPanel(ByVal selectedPanel As Panel)
        Select Case selectedPanel.PanelType
        End Select
        Me.ElevatorPanelsListing.SelectedItem = selectedPanel
        Me.UnitDetails.DataContext = selectedPanel

    End Sub

    ''' <summary>
    ''' Shows the details of the ECU chosen in the list. No selection leaves the previous details shown.
    ''' </summary>
    Private Sub ElevatorPanelsListing_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles ElevatorPanelsListing.SelectionChanged
        If SelectedECU IsNot Nothing Then
            Me.UnitDetails.DataContext = SelectedECU
        End If
    End Sub


    Private Sub ElevatorBankSetup_DataContextChanged(ByVal sender As Object, ByVal e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim currentBank As Bank = TryCast(Me.DataContext, Bank)
        If currentBank IsNot Nothing Then
            ' Loading comes first so the ECU count reflects the loaded bank. An empty bank leaves
            ' the previous details shown.
            currentBank.LoadAll()
            'reload the selected panel (First panel)
            If currentBank.ECUs.Count > 0 Then
                Me.ShowPanel(currentBank.ECUs(0))
            End If
        End If
    End Sub

    Private Sub ecuSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles ecuSetup.Loaded

        ecuSetup.ParentGrid = ElevatorsTabContent

    End Sub

#End Region

End Class
