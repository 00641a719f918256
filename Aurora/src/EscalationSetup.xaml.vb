' Code-behind for a view bound to an Escalation that edits its auxiliary outputs and a
' time-zone-dependent checkbox. A popup lists the auxiliary outputs of the owning site's ACU
' panels, leaving out those already shown for the escalation, through one RadDataFilter field that
' the load, search and add handlers all share. Typing in the search box narrows the list by name.
' Adding an output appends it to the escalation and hides it from the popup. Choosing the all-day
' time zone checks and locks the checkbox.
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Data

Public Class EscalationSetup
    ''' <summary>
    ''' Its Source is set each time the popup list loads, and its descriptors change on search and
    ''' add.
    ''' </summary>
    Private AuxiliaryOutputsFilter As New RadDataFilter

    Private Sub EscalationSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        ' Makes the grid's IsEnabled binding read its source again when the view loads.
        RootGrid.GetBindingExpression(IsEnabledProperty).UpdateTarget()
    End Sub

    Private Sub DeleteAuxiliaryOutputButton_Click(sender As Object, e As RoutedEventArgs)
        ' The row's DataContext is the output to remove, and it is removed only if the user
        ' confirms.
        If HelperFunctions.ConfirmDeleteType(CType(sender.DataContext, AuxiliaryOutput).Name, CStr(LocalizationExtension.GetResource("EventSetup", Nothing))) Then CType(DataContext, Escalation).AuxiliaryOutputs.Remove(CType(sender.DataContext, AuxiliaryOutput))
    End Sub

    Private Sub ShowAddAuxiliaryOutputsPopUp_Click(sender As Object, e As RoutedEventArgs) Handles ShowAddAuxiliaryOutputsPopUp.Click
        AddAuxiliaryOutputsPopup.IsOpen = Not AddAuxiliaryOutputsPopup.IsOpen
    End Sub

    Private Sub AddAuxiliaryOutputsItemsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles AddAuxiliaryOutputsItemsControl.Loaded
        Dim l_ItemsControl As ItemsControl = TryCast(sender, ItemsControl)
        ' Goes from Escalation to TransactionSettings to Site through Parent; a different chain
        ' makes the cast throw.
        Dim l_ParentSite As Site = CType(CType(CType(DataContext, Escalation).Parent, TransactionSettings).Parent, Site)
        Dim l_AvailableAuxiliaryOutputs As New ObservableCollection(Of AuxiliaryOutput)
        ' Only ACU panels are used, and panels whose AuxiliaryOutputs is Nothing are skipped.
        For Each panel As ACU In l_ParentSite.Panels.Where(Function(x) TypeOf x Is ACU).Select(Function(y) CType(y, ACU))
            If panel.AuxiliaryOutputs IsNot Nothing Then
                For Each auxOut As AuxiliaryOutput In panel.AuxiliaryOutputs
                    l_AvailableAuxiliaryOutputs.Add(auxOut)
                Next
            End If
        Next

        ' Where is lazy, so the exclusion is checked against AuxiliaryOutputsItemsControl's items
        ' whenever the filter enumerates.
        AuxiliaryOutputsFilter.Source = l_AvailableAuxiliaryOutputs.Where(Function(x) AuxiliaryOutputsItemsControl.Items.Contains(x) = False)
        AuxiliaryOutputsFilter.FilterDescriptors.Clear()
        l_ItemsControl.ItemsSource = AuxiliaryOutputsFilter.FilteredSource
    End Sub

    Private Sub CloseAddAuxiliaryOutputsPopUp_Click(sender As Object, e As RoutedEventArgs) Handles CloseAddAuxiliaryOutputsPopUp.Click
        AddAuxiliaryOutputsPopup.IsOpen = False
    End Sub

    Private Sub AuxiliaryOutputTextBox_Loaded(sender As Object, e As RoutedEventArgs) Handles AuxiliaryOutputTextBox.Loaded
        CType(sender, TextBox).Clear()
    End Sub

    Private Sub AuxiliaryOutputTextBox_TextChanged(sender As Object, e As TextChangedEventArgs) Handles AuxiliaryOutputTextBox.TextChanged
        ' Replaces every descriptor, including the not-equal ones added by
        ' AddAuxiliaryOutputButton_Click, with one name filter.
        AuxiliaryOutputsFilter.FilterDescriptors.Clear()
        AuxiliaryOutputsFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.Contains, CType(e.OriginalSource, TextBox).Text))
    End Sub

    Private Sub AddAuxiliaryOutputButton_Click(sender As Object, e As RoutedEventArgs)
        Dim l_AuxiliaryOutput As AuxiliaryOutput = CType(e.OriginalSource.DataContext, AuxiliaryOutput)
        CType(DataContext, Escalation).AuxiliaryOutputs.Add(l_AuxiliaryOutput)
        ' Hides the added output by name, so any other output with the same name is hidden too.
        AuxiliaryOutputsFilter.FilterDescriptors.Add(New FilterDescriptor("Name", FilterOperator.IsNotEqualTo, l_AuxiliaryOutput.Name))
    End Sub

    Private Sub TimeZoneComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles TimeZoneComboBox.SelectionChanged
        If Me.TimeZoneComboBox.SelectedItem IsNot Nothing Then
            Dim l_TimeZoneSelected As TimeZone = TryCast(Me.TimeZoneComboBox.SelectedItem.TimeZone, TimeZone)
            If l_TimeZoneSelected IsNot Nothing Then
                ' Object.Equals also handles an ID that is Nothing.
                If Object.Equals(l_TimeZoneSelected.ID, TimeZone.AllDay.ID) Then
                    If Not Me.DuringTimeZoneCheckBox.IsChecked Then Me.DuringTimeZoneCheckBox.IsChecked = True
                    Me.DuringTimeZoneCheckBox.IsEnabled = False
                Else
                    ' Only the Edit-EventSettings role re-enables the checkbox; otherwise it keeps
                    ' its current state, so it stays disabled after an all-day choice.
                    If TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-EventSettings") Then
                        Me.DuringTimeZoneCheckBox.IsEnabled = True
                    End If
                End If
            End If
        End If
    End Sub
End Class
