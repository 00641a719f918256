''' <summary>
''' The floor masks of the KONE elevator panels (ECU) of a site: each floor's state, saved with
''' its panel.
''' </summary>
Public Class KONEGlobalMaskSetup
    Implements IAuroraSetupControl

    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

    Public Sub New()
        InitializeComponent()
        StateColumn.ItemsSource = [Enum].GetValues(GetType(Enums.State))
    End Sub

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    Private ReadOnly Property SelectedPanel As ECU
        Get
            Return TryCast(ElevatorPanels.SelectedItem, ECU)
        End Get
    End Property

    Public Sub Initialize(ByVal site As Site) Implements IAuroraSetupControl.Initialize
        Dim panels As List(Of ECU) = site.Panels.OfType(Of ECU)().ToList()
        ElevatorPanels.ItemsSource = panels
        ElevatorPanels.SelectedIndex = If(panels.Count > 0, 0, -1)
    End Sub

    Private Sub ElevatorPanels_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' The panel left behind keeps its changes until Save or ConfirmExit.
        Masks.ItemsSource = If(SelectedPanel Is Nothing, Nothing, SelectedPanel.Masks)
    End Sub

    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim modified As List(Of ECU) = ModifiedPanels()
        If modified.Count = 0 Then Return True
        Select Case MessageBox.Show(ResourceTools.GetResource("SaveChangesQuestion"), ResourceTools.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
            Case MessageBoxResult.Yes
                Return Save()
            Case MessageBoxResult.No
                For Each ecu In modified
                    ecu.Masks.RejectChanges()
                Next
                Return True
            Case Else
                Return False
        End Select
    End Function

    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Try
            For Each ecu In ModifiedPanels()
                ecu.Save()
            Next
            Return True
        Catch ex As ValvivioValidationException
            MessageBox.Show(String.Join(Environment.NewLine, ex.InvalidPropertyErrors.Select(Function(v) v.ErrorMessage)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End Try
    End Function

    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        If SelectedPanel IsNot Nothing Then SelectedPanel.Masks.Refresh(True)
    End Sub

    Private Function ModifiedPanels() As List(Of ECU)
        Dim panels As IEnumerable(Of ECU) = TryCast(ElevatorPanels.ItemsSource, IEnumerable(Of ECU))
        If panels Is Nothing Then Return New List(Of ECU)
        Return panels.Where(Function(p) p.WasModified).ToList()
    End Function

End Class
