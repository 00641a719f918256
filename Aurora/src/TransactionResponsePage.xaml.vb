' Code-behind for a page that searches transactions, shows them in a Telerik grid, opens one in a
' response dialog and changes statuses in bulk. The constructor collects every panel of the
' current principal's sites, and a site selection narrows that list into PanelComboBox.
' GetTransactions turns the control values into filter arguments for
' TransactionResponse.GetTransactions and binds the returned list to the grid. A
' collection-changed handler on the grid's Items keeps the count label in step with searches,
' removals and resets. The status buttons save each listed transaction, then refresh or clear the
' grid.
Option Explicit On
Option Infer Off

Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Partial Public Class TransactionResponsePage

    ''' <summary>
    ''' Flat list of every panel of every site of the current principal, filled once in the
    ''' constructor and filtered by parent site in SiteComboBox_SelectionChanged.
    ''' </summary>
    Public Property SitePanels() As List(Of Panel)

    Sub New()
        InitializeComponent()

        SitePanels = New List(Of Panel)
        ' Throws if the current principal is not a ValvivioPrincipal.
        For Each Site As Site In CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites
            For Each sitePanel As Panel In Site.Panels
                SitePanels.Add(sitePanel)
            Next
        Next

        ' Tracking the Items collection instead of ItemsSource lets the count label follow single
        ' removals after the dialog as well as full reloads and clears.
        AddHandler CType(TransactionGridView.Items, Specialized.INotifyCollectionChanged).CollectionChanged, AddressOf TransactionGridViewItems_CollectionChanged

        SetDefaultDates()

    End Sub

    Private Sub TransactionResponsePage_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' Going to -1 and then to 0 forces SelectionChanged even when index 0 was already
        ' selected, so PanelComboBox is rebuilt for the first site after the criteria are reset.
        SiteComboBox.SelectedIndex = -1
        ClearSearchCriteria()
        SiteComboBox.SelectedIndex = 0

        SiteComboBox.Focus()
    End Sub

    Private Sub TransactionGridViewItems_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If TransactionGridView.Items.Count = 0 Then
            TransactionCount.Content = String.Empty
        Else
            ' The resource is a format template whose {0} gets the item count, so 12 rows show the
            ' "ShowingTransactions" text with "12" inserted.
            TransactionCount.Content = String.Format(ResourceTools.LocalizationExtension.GetResource("ShowingTransactions", Nothing), TransactionGridView.Items.Count.ToString)
        End If
    End Sub

    Private Sub SetDefaultDates()
        ' The defaults span the whole current day, from 00:00:00 to 23:59:59.
        FromDate.SelectedValue = New DateTime(Now.Year, Now.Month, Now.Day, 0, 0, 0)
        ToDate.SelectedValue = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
    End Sub

#Region "Click Events"

    Private Sub SearchButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchButton.Click
        GetTransactions()
    End Sub

    Private Sub ClearButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles ClearButton.Click
        ClearSearchCriteria()
    End Sub

    Private Sub ClearSearchCriteria()
        ' Index 0 of each filter combo is the no-filter entry, which GetTransactions reads through
        ' its "> 0" checks; the general type combo is reset to index 1 instead.
        NewRadioButton.IsChecked = True
        DeviceTypeComboBox.SelectedIndex = 0
        DeviceNameTextBox.Clear()
        TransactionTypeComboBox.SelectedIndex = 0
        PanelComboBox.SelectedIndex = 0
        GeneralTransactionTypeComboBox.SelectedIndex = 1

        TransactionGridView.ItemsSource = Nothing
    End Sub

#End Region

    Private Sub GetTransactions()
        'Get the filter criteria.
        Dim alarmStatus As Integer

        ' The dates are validated only in date mode; in the other modes they are still passed to
        ' the query unchecked.
        If DateRadioButton.IsChecked Then
            If Not FromDate.SelectedValue.HasValue OrElse Not ToDate.SelectedValue.HasValue Then
                DisplayErrorMessage(GetResource("PleaseSelectReportDates"), Title)
                Exit Sub
            End If

            If FromDate.SelectedValue > ToDate.SelectedValue Then
                DisplayErrorMessage(GetResource("FromDateGreaterThanToDate"), Title)
                Exit Sub
            End If
        End If

        ' IsChecked is a nullable Boolean, so "= True" treats an unset button as not checked;
        ' codes 0 to 3 follow the radio buttons, with 3 for date mode.
        If NewRadioButton.IsChecked = True Then
            alarmStatus = 0
        ElseIf OnHoldRadioButton.IsChecked = True Then
            alarmStatus = 1
        ElseIf CompletedRadioButton.IsChecked = True Then
            alarmStatus = 2
        ElseIf DateRadioButton.IsChecked = True Then
            alarmStatus = 3
        Else
            DisplayErrorMessage(GetResource("PleaseSelectValidAlarmStatus"), Title)
            Exit Sub
        End If

        TransactionGridView.ItemsSource = Nothing

        ' Guid.Empty is passed when no site or no specific panel is chosen.
        Dim siteGuid As Guid = Guid.Empty
        Dim site As Site
        site = SiteComboBox.SelectedItem
        If site IsNot Nothing Then
            siteGuid = CType(site, Base).ID
        End If

        Dim panelGuid As Guid = Guid.Empty
        ' Index 0 is the "All" item added in SiteComboBox_SelectionChanged, so only a higher index
        ' can hold a real Panel.
        If PanelComboBox.SelectedIndex > 0 Then
            If TypeOf PanelComboBox.SelectedItem Is Panel Then
                panelGuid = CType(PanelComboBox.SelectedItem, Panel).ID
            End If
        End If

        ' -1 stands for no device type chosen; a transaction type left as Nothing takes the enum's
        ' zero value.
        Dim deviceType As Enums.DeviceType = -1
        If DeviceTypeComboBox.SelectedIndex > 0 Then
            If TypeOf DeviceTypeComboBox.SelectedItem Is Enums.DeviceType Then
                deviceType = DeviceTypeComboBox.SelectedItem
            End If
        End If

        Dim transactionType As Enums.TransactionType = Nothing
        If TransactionTypeComboBox.SelectedIndex > 0 Then
            If TypeOf TransactionTypeComboBox.SelectedItem Is Enums.TransactionType Then
                transactionType = TransactionTypeComboBox.SelectedItem
            End If
        End If

        Dim generalTransactionType As Integer
        ' Late-bound read of Tag from the selected item; it throws if nothing is selected.
        generalTransactionType = GeneralTransactionTypeComboBox.SelectedValue.Tag

        ' WaitCursor is disposed at End Using, even when the query throws.
        Using New WaitCursor

            Dim list As List(Of Transaction)
            list = TransactionResponse.GetTransactions(alarmStatus, FromDate.SelectedValue, ToDate.SelectedValue,
                                                        siteGuid, panelGuid, deviceType, DeviceNameTextBox.Text, transactionType, generalTransactionType)


            If list.Count = 0 Then
                DisplayInfoMessage(ResourceTools.LocalizationExtension.GetResource("NoTransactionsFoundWithSearchCriteria", Nothing), Title)
            End If

            TransactionGridView.ItemsSource = list

            ' Shows the newest transactions first.
            TransactionGridView.SortDescriptors.Add(New Telerik.Windows.Data.SortDescriptor With {.Member = "Date", .SortDirection = System.ComponentModel.ListSortDirection.Descending})

        End Using

    End Sub

    Private Sub SiteComboBox_SelectionChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles SiteComboBox.SelectionChanged
        ' PanelComboBox can still be Nothing if this event fires while the XAML is loading and the
        ' later controls are not yet created.
        If PanelComboBox Is Nothing Then Exit Sub
        If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).Sites Is Nothing Then Exit Sub

        Dim comboBox As ComboBox = CType(sender, ComboBox)

        If comboBox Is Nothing Then Exit Sub

        TransactionGridView.ItemsSource = Nothing

        PanelComboBox.Items.Clear()
        PanelComboBox.Items.Add(New AllComboBoxItem With {.Name = ResourceTools.LocalizationExtension.GetResource("All", Nothing)})

        If Not SitePanels Is Nothing Then
            For Each sitePanel As Panel In SitePanels
                ' Reference comparison: a panel is kept only when its Parent is the same object as
                ' the selected site.
                If CType(sitePanel.Parent, Site) Is CType(comboBox.SelectedItem, Base) Then
                    PanelComboBox.Items.Add(sitePanel)
                End If
            Next
        End If

        ' Starts on the "All" entry, so a new site never keeps a panel filter from another site.
        PanelComboBox.SelectedIndex = 0
    End Sub
    Private Sub DateRadioButton_Unchecked(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles DateRadioButton.Unchecked
        SetDefaultDates()
    End Sub

    Private Sub TransactionGridView_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles TransactionGridView.MouseDoubleClick
        Dim transaction As Transaction = TransactionGridView.SelectedItem
        If Not transaction Is Nothing Then
            Dim window As ResponseInstructionWindow
            window = New ResponseInstructionWindow
            window.DataContext = transaction
            window.ShowDialog()

            ' After the dialog closes, a transaction whose status no longer matches the chosen
            ' status mode is dropped from the grid, which also updates the count label; date mode
            ' keeps every row.
            If (NewRadioButton.IsChecked AndAlso transaction.Status <> Enums.TransactionStatus.[New]) OrElse
                (OnHoldRadioButton.IsChecked AndAlso transaction.Status <> Enums.TransactionStatus.OnHold) OrElse
                (CompletedRadioButton.IsChecked AndAlso transaction.Status <> Enums.TransactionStatus.Complete) Then
                'Remove from the collection.
                TransactionGridView.Items.Remove(transaction)
            End If
        End If
    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As System.Windows.Data.FilterEventArgs)
        ' Accepts every general type except TransactionRequest, so that value is hidden from the
        ' list this filter is applied to.
        If Not CInt(e.Item) = Enums.GeneralTransactionType.TransactionRequest Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub CompleteAllButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CompleteAllButton.Click

        ' Editing needs both the Master or Administrator role and the Edit-TransactionResponse
        ' role.
        If Not (TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") OrElse TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Administrator")) OrElse
            Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title), Title)
            Exit Sub
        End If

        Dim site As Site = SiteComboBox.SelectedItem
        If site Is Nothing Then
            DisplayErrorMessage(GetResource("PleaseSelectSite"), Title)
        Else
            Using New WaitCursor
                ' After every alarm of the site is cleared, the grid is emptied; only date mode
                ' runs the search again, so in status modes the grid stays empty until the next
                ' search.
                TransactionResponse.ClearAllAlarms(site.ID)

                TransactionGridView.ItemsSource = Nothing

                If DateRadioButton.IsChecked Then
                    GetTransactions()
                End If

            End Using
        End If

    End Sub

    Private Sub OnHoldButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles OnHoldButton.Click
        UpdateTransactions(Enums.TransactionStatus.OnHold)
    End Sub

    Private Sub CompleteButton_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CompleteButton.Click
        UpdateTransactions(Enums.TransactionStatus.Complete)
    End Sub

    Private Sub UpdateTransactions(ByVal newStatus As Enums.TransactionStatus)
        If Not TryCast(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            DisplayErrorMessage(String.Format(ResourceTools.LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Title), Title)
        Else
            Using New WaitCursor

                ' Goes through the rows the grid currently holds and saves each one separately;
                ' rows already Complete are skipped, so they never move back to another status.
                For Each transaction As Transaction In TransactionGridView.Items
                    If transaction.Status <> Enums.TransactionStatus.Complete Then
                        transaction.Status = newStatus
                        transaction.Save()
                    End If
                Next

                If NewRadioButton.IsChecked AndAlso newStatus = Enums.TransactionStatus.Complete Then
                    'We need to remove all items from the collection because they cannot remain in the 'new' collection.
                    'Must be set to 'nothing' so that the collection completely refreshes. If removeall or clear is called, a filter is hit for every 
                    'item when it is removed. This causes a performance hit at runtime, often dislaying no records and a message of incorrect numbers
                    'of records selected. Setting the source as nothing fixes the problem and is much faster.
                    TransactionGridView.ItemsSource = Nothing
                End If

                ' Re-evaluates the grid view so the changed statuses show; if ItemsSource was just
                ' cleared, this refreshes an empty grid.
                TransactionGridView.Items.Refresh()

            End Using
        End If
    End Sub

End Class
