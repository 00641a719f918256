' Code-behind for a popup where the user picks a panel or device and ticks transaction types,
' creating or removing entries in the DeviceTransactions of the TransactionSettings data context.
' The check handlers act only while AddToggleButton is checked. The addingTransactions flag makes
' them ignore IsSelected changes made by code, such as clearing the list or auto-ticking related
' Access Denied or Access Granted types. Changing the panel or device, or closing the popup,
' clears every tick without removing stored transactions. A per-row delete button removes a single
' transaction after confirmation.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports System.ComponentModel.DataAnnotations
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls.GridView

Public Class AssignDevicesAndTransactions
    ''' <summary>
    ''' True while code itself sets IsSelected on list items, so the Checked and Unchecked events
    ''' those changes raise return without creating or removing transactions.
    ''' </summary>
    Dim addingTransactions As Boolean = False
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub AssignDevicesAndTransactions_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Row containers exist only once the control is loaded, so permission-dependent IsEnabled
        ' bindings are refreshed here.
        UpdatePermissionBindings()
    End Sub

    Private Sub UpdatePermissionBindings()
        'permission binding
        AddToggleButton.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()

        'Update all the rows in the gridview
        Dim d As IEnumerable = TryCast(DeviceGridView.ItemsSource, IEnumerable)

        If d IsNot Nothing Then
            For Each item As Object In d
                ' ContainerFromItem returns Nothing for items with no generated row, such as
                ' virtualized ones, so those rows are skipped.
                Dim row As GridViewRow = TryCast(DeviceGridView.ItemContainerGenerator.ContainerFromItem(item), GridViewRow)
                If row IsNot Nothing Then
                    row.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
    End Sub

    Private Sub AddToggleButton_Click(sender As Object, e As RoutedEventArgs) Handles AddToggleButton.Click
        'select nothing
        If AddToggleButton.IsChecked = True Then
            ' Entering add mode starts with no panel or device selected; the SelectionChanged
            ' handlers then clear the ticks as well.
            PanelComboBox.SelectedItem = Nothing
            DeviceComboBox.SelectedItem = Nothing
        End If

    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        'deletes the unique selected row (not the selected one in the gridview)
        Dim button As Button = TryCast(sender, Button)
        ' The button's DataContext is its own row's DeviceTransaction, so that row is deleted
        ' whatever the grid's current selection is.
        If button Is Nothing Then Return

        Dim deviceTransaction As DeviceTransaction = TryCast(button.DataContext, DeviceTransaction)

        If deviceTransaction Is Nothing Then Return

        ' Removal happens only when the user confirms the dialog, which shows the device name and
        ' the localized transaction type.
        If HelperFunctions.ConfirmDelete(deviceTransaction.Device.Name, Utils.GetEnumResource(deviceTransaction.TransactionType), CStr(LocalizationExtension.GetResource("EventSetup", Nothing)), False) Then
            Dim setting As TransactionSettings = TryCast(DataContext, TransactionSettings)

            If setting IsNot Nothing Then
                setting.DeviceTransactions.Remove(deviceTransaction)
            End If
        End If

    End Sub


    Private Sub TransactionCheckBox_Checked(sender As Object, e As RoutedEventArgs)
        ' IsChecked is a nullable Boolean; Not Nothing is Nothing, which If treats as false, so
        ' this returns only when IsChecked is exactly False.
        If Not AddToggleButton.IsChecked Then Return

        ' Skips Checked events raised by code that sets IsSelected, so an auto-tick does not add
        ' the transaction a second time.
        If addingTransactions = True Then Return

        Dim setting As TransactionSettings = TryCast(Me.DataContext, TransactionSettings)
        If setting IsNot Nothing Then

            Dim thisDevice As Device

            ' When the device combo holds a plain ComboBoxItem whose text equals the panel's text,
            ' the transaction goes to the selected panel itself; otherwise it goes to the selected
            ' device.
            If PanelComboBox.SelectedItem IsNot Nothing AndAlso DeviceComboBox.SelectedItem IsNot Nothing AndAlso TypeOf DeviceComboBox.SelectedItem Is ComboBoxItem AndAlso PanelComboBox.Text = DeviceComboBox.Text Then
                thisDevice = DirectCast(PanelComboBox.SelectedItem, Device)
            Else
                thisDevice = DirectCast(DeviceComboBox.SelectedItem, Device)
            End If


            ' No device is selected, so an error is shown and nothing is created; the checkbox
            ' stays ticked.
            If thisDevice Is Nothing Then
                HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SelectDevice", Nothing)), CStr(LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
                Return

            End If


            'Add: Get the datacontext object which is the TransactionEnumListItem object which contains the DoorTransactions enum when a checkbox was checked
            'Remove: Get the datacontext object too 
            Dim item As TransactionEnumListItem = TryCast(TryCast(sender, CheckBox).DataContext, TransactionEnumListItem)

            If item IsNot Nothing Then
                Try

                    ' Only DoorTransactions values get the group expansion; other enum types add
                    ' just the single ticked value.
                    If TypeOf item.TheEnum Is DoorTransactions Then
                        'SAM-858 Enhancement: When a Access Denied is checked in the checklist
                        'Check all the other Access Denied transactions in DoorTransactions
                        'Then add those the devicetransaction list 
                        If Object.Equals(item.TheEnum, DoorTransactions.AccessDenied) Then

                            ' Raised before ticking the sibling items so that their Checked events
                            ' return at once instead of re-entering this handler.
                            addingTransactions = True

                            ' Matches every DoorTransactions member whose name contains
                            ' "AccessDenied" in any letter case, AccessDenied itself included.
                            For Each denied As DoorTransactions In DirectCast([Enum].GetValues(GetType(DoorTransactions)), DoorTransactions()).Where(Function(x As DoorTransactions) x.ToString().IndexOf("AccessDenied", StringComparison.OrdinalIgnoreCase) >= 0)

                                'Add the devicetransaction 
                                Try
                                    ' An ArgumentException here is taken to mean the pair already
                                    ' exists; it is ignored so the rest of the group is still
                                    ' added.
                                    setting.DeviceTransactions.Create(thisDevice, denied)
                                Catch deniedEx As ArgumentException
                                    'if can't add devicetransaction (already exists) do nothing 
                                End Try


                                'Check them in the list without adding anothe devicetransaction
                                For Each evt As TransactionEnumListItem In DeviceTransactionListBox.Items
                                    ' Ticks the matching list item so the list shows the whole
                                    ' group as assigned; the flag keeps its Checked handler inert.
                                    If evt.TheEnum.Equals(denied) Then evt.IsSelected = True


                                Next

                            Next

                            addingTransactions = False
                        ElseIf Object.Equals(item.TheEnum, DoorTransactions.AccessGranted) Then

                            addingTransactions = True

                            ' Same expansion as for Access Denied, for members whose name contains
                            ' "AccessGranted".
                            For Each granted As DoorTransactions In DirectCast([Enum].GetValues(GetType(DoorTransactions)), DoorTransactions()).Where(Function(x As DoorTransactions) x.ToString().IndexOf("AccessGranted", StringComparison.OrdinalIgnoreCase) >= 0)

                                'Add the devicetransaction 
                                Try
                                    setting.DeviceTransactions.Create(thisDevice, granted)
                                Catch grantedEx As ArgumentException
                                    'if can't add devicetransaction (already exists) do nothing 
                                End Try


                                'Check them in the list without adding anothe devicetransaction
                                For Each evt As TransactionEnumListItem In DeviceTransactionListBox.Items
                                    If evt.TheEnum.Equals(granted) Then evt.IsSelected = True


                                Next

                            Next

                            addingTransactions = False

                        Else
                            ' Any other DoorTransactions value is added alone; an
                            ' ArgumentException from Create falls through to the Catch below.
                            setting.DeviceTransactions.Create(thisDevice, item.TheEnum)

                        End If

                    Else
                        setting.DeviceTransactions.Create(thisDevice, item.TheEnum)
                    End If

                Catch ex As ArgumentException

                    ' Shows the exception text with the device and item names, then returns; the
                    ' checkbox stays ticked.
                    HelperFunctions.DisplayErrorMessage(String.Format("{0} ('{1}', '{2}') {3}", ex.Message, thisDevice.Name, item.Name, Environment.NewLine), CStr(LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
                    Return
                End Try

            End If
        End If
    End Sub

    Private Sub TransactionCheckBox_Unchecked(sender As Object, e As RoutedEventArgs)

        ' Same add-mode rule as the Checked handler: it returns only when IsChecked is exactly
        ' False.
        If Not AddToggleButton.IsChecked Then Return

        ' Skips the Unchecked events raised by ClearTransactions, so clearing the ticks never
        ' deletes stored transactions.
        If addingTransactions = True Then Return

        Dim setting As TransactionSettings = TryCast(Me.DataContext, TransactionSettings)
        If setting IsNot Nothing Then

            ' Unlike the Checked handler, an empty device selection does nothing here and shows no
            ' message.
            If DeviceComboBox.SelectedItem IsNot Nothing Then
                Dim thisDevice As Device

                ' As in the Checked handler, a plain ComboBoxItem whose text matches the panel's
                ' text resolves to the panel.
                If PanelComboBox.SelectedItem IsNot Nothing AndAlso TypeOf DeviceComboBox.SelectedItem Is ComboBoxItem AndAlso PanelComboBox.Text = DeviceComboBox.Text Then
                    thisDevice = DirectCast(PanelComboBox.SelectedItem, Device)
                Else
                    thisDevice = DirectCast(DeviceComboBox.SelectedItem, Device)
                End If

                If thisDevice Is Nothing Then
                    HelperFunctions.DisplayErrorMessage(CStr(LocalizationExtension.GetResource("SelectDevice", Nothing)), CStr(LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
                    Return
                End If


                'Add: Get the datacontext object which is the TransactionEnumListItem object which contains the DoorTransactions enum when a checkbox was checked
                'Remove: Get the datacontext object too 
                Dim item As TransactionEnumListItem = CType(DirectCast(sender, CheckBox).DataContext, TransactionEnumListItem)

                If item IsNot Nothing Then
                    Try
                        ' Removes by device and enum; an ArgumentException is shown to the user
                        ' and the checkbox stays unticked.
                        setting.DeviceTransactions.Remove(thisDevice, item.TheEnum)
                    Catch ex As ArgumentException
                        HelperFunctions.DisplayErrorMessage(String.Format("{0} ('{1}', '{2}') {3}", ex.Message, thisDevice.Name, item.Name, Environment.NewLine), CStr(LocalizationExtension.GetResource("AssignDevicesAndTransactions", Nothing)))
                        Return
                    End Try

                End If
            End If
        End If
    End Sub

    Private Sub CloseAssignPopupButton_Click(sender As Object, e As RoutedEventArgs) Handles CloseAssignPopupButton.Click
        ' Leaves add mode, so later tick changes no longer create or remove transactions.
        AddToggleButton.IsChecked = False
    End Sub

    Private Sub AssignPopup_Closed(sender As Object, e As EventArgs) Handles AssignPopup.Closed
        ' Clears the ticks so the next time the popup opens no type appears ticked.
        ClearTransactions()
    End Sub

    Private Sub DeviceComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles DeviceComboBox.SelectionChanged
        ClearTransactions()
    End Sub

    Private Sub PanelComboBox_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles PanelComboBox.SelectionChanged
        ' Clearing a non-null device selection also raises DeviceComboBox.SelectionChanged, so
        ' ClearTransactions can run twice; this is harmless because it only unticks items.
        DeviceComboBox.SelectedItem = Nothing
        ClearTransactions()
    End Sub

    Private Sub ClearTransactions()
        ' The flag is set inside Try/Finally so the Unchecked handler ignores these changes, and
        ' Finally resets it even if an item throws.
        addingTransactions = True
        Try
            For Each item As TransactionEnumListItem In DeviceTransactionListBox.Items
                item.IsSelected = False
            Next
        Finally
            addingTransactions = False
        End Try
    End Sub

    Public Sub Refresh()
        ' Only requests a re-render of the list box; its bindings are not re-evaluated.
        DeviceTransactionListBox.InvalidateVisual()
    End Sub
End Class
