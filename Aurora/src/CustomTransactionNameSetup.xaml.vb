' Lets the user add and delete custom transaction names kept in the shared
' ApplicationSettings.CustomTransactionNames collection, and save them to the database. Loaded
' attaches a collection-changed handler and a navigation guard, and Unloaded detaches the
' collection handler. Each add or remove on the shared collection is queued onto the UI dispatcher
' and copied into the view model's list. Add, delete and save first check the database connection.
' Save checks the bound controls and the collection before writing, and on a concurrency conflict
' it refreshes and retries. ConfirmExit and the navigation guard ask about unsaved changes before
' the page is left.
#Region " Imports "

Option Explicit On

Imports System.Collections.ObjectModel
Imports Telerik.Windows.Controls
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Text
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports Valvivio.ResourceTools
Imports System.Windows.Threading
Imports System.Windows.Navigation

#End Region ' Imports

Partial Public Class CustomTransactionNameSetup
    Inherits Page

#Region " Constructor "

    Public Sub New()
        InitializeComponent()
    End Sub

#End Region ' Constructor

#Region " Event Handlers "

    Private Sub CustomTransactionNameSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The cast exposes CollectionChanged on the shared collection. The Nothing check lets the
        ' page load even when no names are loaded.
        If ApplicationSettings.CustomTransactionNames IsNot Nothing Then AddHandler CType(ApplicationSettings.CustomTransactionNames, HelperClasses.MTObservableCollection(Of CustomTransactionName)).CollectionChanged, AddressOf CustomTransactionNameListChanged

        ' This handler stays attached until a navigation is allowed, and then the handler removes
        ' itself.
        AddHandler NavigationService.Navigating, AddressOf NavigationService_Navigating

        AddToggleButton.Focus()

        ' This only warns the user; the page still loads without a connection.
        If Not DbExtensions.DatabaseState.CanConnect Then MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
    End Sub

    Private Sub CustomTransactionNameSetup_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        ' Detached here so the page stops handling changes once it leaves; Loaded attaches it again.
        If ApplicationSettings.CustomTransactionNames IsNot Nothing Then RemoveHandler CType(ApplicationSettings.CustomTransactionNames, HelperClasses.MTObservableCollection(Of CustomTransactionName)).CollectionChanged, AddressOf CustomTransactionNameListChanged
    End Sub

    ''' <summary>
    ''' Filter for the device type list. The four listed types are rejected and every other value is
    ''' accepted, including None, which the add popup treats as "no device chosen".
    ''' </summary>
    Private Sub DeviceType_Filter(ByVal sender As Object, ByVal e As FilterEventArgs)
        Dim enumItem = CType(e.Item, DeviceType)

        Select Case enumItem
            Case DeviceType.OccupancySensor, DeviceType.OutputModule, DeviceType.CountSensor, DeviceType.Camera
                ' Hide the enums of the types that are listed in this case because then nested if 
                ' statements will not be required inside of the XAML.
                e.Accepted = False
                Return
        End Select

        e.Accepted = True
    End Sub

    Private Sub AddToggleButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles AddToggleButton.Click
        ' The message is shown and the handler returns before the device selection is touched.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionAddFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' When the toggle has just become checked, the popup opens with no device selected.
        If Me.AddToggleButton.IsChecked.GetValueOrDefault() Then
            Me.DeviceComboBox.SelectedItem = Nothing
        End If
    End Sub

    Private Sub DeleteButton_Click(sender As Object, e As RoutedEventArgs)
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionDeleteFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' The sender is read late-bound, and its DataContext is the row's item. TryCast returns
        ' Nothing for any other type, and the method then stops.
        Dim name = TryCast(sender.DataContext, CustomTransactionName)

        If name Is Nothing Then Return

        ' The item is removed only after the user confirms. The removal raises CollectionChanged,
        ' so CustomTransactionNameListChanged also removes it from the view model's list.
        If HelperFunctions.ConfirmDelete(Title, name.Name, Nothing, True) Then
            ApplicationSettings.CustomTransactionNames.Remove(name)
        End If
    End Sub

    Private Sub CloseNamePopupButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles CloseNamePopupButton.Click
        AddToggleButton.IsChecked = False
    End Sub

#End Region ' Event Handlers

#Region " Overrides "

    'TFS 209751: added return value for save method, so parent window can determine if exit 
    '            should be cancelled based on success of the save operation
    Public Function Save() As Boolean
        ' Returns True only when the collection's Save finishes without an exception. A validation
        ' failure, an error or a declined retry returns False, so the caller can keep the page
        ' open.
        If Not DbExtensions.DatabaseState.CanConnect Then
            MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Return False
        End If

        If ApplicationSettings.CustomTransactionNames Is Nothing Then Return False

        Dim result As Boolean = False

        Dim errorMessageList = New List(Of String)()
        Dim invalidPropertyErrors = New List(Of ValvivioValidationError)()

        ' Or, unlike OrElse, runs both checks, so both error lists are filled before the messages
        ' are combined.
        If Not ValidationHelper.IsValid(Me.TransactionListing, errorMessageList) Or Not ApplicationSettings.CustomTransactionNames.Validate(invalidPropertyErrors) Then
            ValidationHelper.RevalidateBindings(Me.TransactionListing, invalidPropertyErrors)

            ' Property errors are added as "instance: message" lines, and lines already in the
            ' list are skipped.
            For Each propError In invalidPropertyErrors
                Dim errorMessage As String = String.Format("{0}: {1}", propError.InstanceName, propError.ErrorMessage)

                If Not errorMessageList.Contains(errorMessage) Then errorMessageList.Add(errorMessage)
            Next

            Dim sb As New StringBuilder()

            For Each errorMessage In errorMessageList
                sb.AppendLine(errorMessage)
            Next

            MessageBox.Show(sb.ToString(), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ApplicationSettings.CustomTransactionNames.Save()

                result = True
            Catch ex As ValvivioValidationException
                ValidationHelper.RevalidateBindings(Me.TransactionListing, ex.InvalidPropertyErrors)
                MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioConcurrencyException
                Dim caption = GetResource("ConcurrencyExceptionTitle", Nothing)
                Dim message = GetResource("ConcurrencyExceptionMessage", Nothing)

                Dim mbResult = MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning)

                If mbResult = MessageBoxResult.No Then
                    ApplicationSettings.CustomTransactionNames.Refresh(False)
                Else
                    ApplicationSettings.CustomTransactionNames.Refresh(True)
                    result = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                MessageBox.Show(GetResource("DatabaseConnectionSaveFail", Nothing), GetResource("DatabaseConnectionLost", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim message = GetResource("SaveError", Nothing)
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
                MessageBox.Show(message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

        Return result

    End Function

    Public Sub Refresh()
        ' Does nothing when no names collection is loaded.
        If ApplicationSettings.CustomTransactionNames Is Nothing Then Return

        ApplicationSettings.CustomTransactionNames.Refresh(True)
    End Sub

    Public Function ConfirmExit() As Boolean
        ' Allows the exit without a prompt when there is no collection or it has no changes.
        If ApplicationSettings.CustomTransactionNames Is Nothing Then Return True
        If Not ApplicationSettings.CustomTransactionNames.WasModified Then Return True

        Dim canExit As Boolean = True

        ' Yes allows the exit only if the save succeeds. No discards the changes and allows the
        ' exit. Cancel, or closing the box, keeps the user on the page.
        Select Case MessageBox.Show(GetResource("SaveChangesQuestion", Nothing), GetResource("ConfirmExit", Nothing), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            Case MessageBoxResult.Yes
                Using New WaitCursor()
                    canExit = Save()
                End Using
            Case MessageBoxResult.No
                Using New WaitCursor()
                    ApplicationSettings.CustomTransactionNames.RejectChanges()
                End Using
            Case Else
                canExit = False
        End Select

        Return canExit

    End Function

#End Region ' Overrides

#Region " Methods "

    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' With no connection, every navigation is cancelled. Once navigation is allowed, the
        ' handler is removed so later navigations are not prompted again.
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
            Return
        End If
    End Sub

    Private Sub CustomTransactionNameListChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' Changes are queued asynchronously onto TransactionListing's dispatcher. Only Add and
        ' Remove are copied; other actions such as Reset or Replace are ignored.
        Dim vm As ApplicationSettingsViewModel = CType(FindResource("ApplicationSettingsVM"), ApplicationSettingsViewModel)

        If e.Action = NotifyCollectionChangedAction.Add Then
            For Each item In e.NewItems
                TransactionListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf AddItem), item, vm.CustomTransactionNames)
            Next
        ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
            For Each item In e.OldItems
                ' RemoveItem has the same signature as AddItem, so AddItemDelegate can wrap it.
                TransactionListing.Dispatcher.BeginInvoke(New AddItemDelegate(AddressOf RemoveItem), item, vm.CustomTransactionNames)
            Next
        End If
    End Sub

    Private Sub AddItem(name As CustomTransactionName, list As ObservableCollection(Of CustomTransactionName))
        ' The Contains check keeps the view model's list free of duplicates if the same item is
        ' queued more than once.
        If list.Contains(name) Then Return
        list.Add(name)
    End Sub

    Private Delegate Sub AddItemDelegate(name As CustomTransactionName, list As ObservableCollection(Of CustomTransactionName))

    Private Sub RemoveItem(name As CustomTransactionName, list As ObservableCollection(Of CustomTransactionName))
        ' Removing an item that is not in the list is skipped.
        If Not list.Contains(name) Then Return
        list.Remove(name)
    End Sub

    Private Delegate Sub RemoveItemDelegate(name As CustomTransactionName, list As ObservableCollection(Of CustomTransactionName))

    Private Sub AddNameButton_Click(sender As Object, e As RoutedEventArgs)
        ' When the toggle is unchecked, the popup is closing and nothing is added.
        Dim closing As Boolean? = Not AddToggleButton.IsChecked
        If closing.GetValueOrDefault() Then Return

        Dim selectedDeviceType As DeviceType = CType(DeviceComboBox.SelectedItem, DeviceType)

        ' None is the placeholder entry, so no name is created until a real device type is chosen.
        If selectedDeviceType = DeviceType.None Then ' Selected the null item, so inform the user to select a device to add.
            MessageBox.Show(GetResource("SelectDevice", Nothing), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        ' The sender's DataContext is the clicked transaction row; a row of any other type is
        ' ignored.
        Dim transactionEnumItem = TryCast(sender.DataContext, TransactionEnumListItem)

        If transactionEnumItem Is Nothing Then Return

        Try
            ' An ArgumentException from Create is shown to the user as-is. Refreshing Items makes
            ' the list box re-evaluate its entries after the new name is added.
            ApplicationSettings.CustomTransactionNames.Create(selectedDeviceType, transactionEnumItem.TheEnum)
            Me.TransactionListBox.Items.Refresh()
        Catch ex As ArgumentException
            MessageBox.Show(ex.Message, Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message = GetResource("AddCustomTransactionNameError", Nothing)
            ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Add Error", Environment.NewLine, ex.ToString(), ex.StackTrace))
            MessageBox.Show(CStr(message), Me.Title, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

#End Region ' Methods

End Class
