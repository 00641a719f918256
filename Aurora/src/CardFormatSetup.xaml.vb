' Edits the application-wide card format collection held in ApplicationSettings.CardFormats.
' Loading refreshes that collection and re-evaluates the bindings that depend on permissions.
' Adding takes a card format type picked from a popup list, creates a format of that type and
' selects it, while deleting asks for confirmation before removing one. Save checks the role, the
' database connection and validation, then either reports every error in one message box or saves;
' a concurrency conflict can refresh and call Save again. The popup click handler must store the
' popup in clickSenderPopup before ClosePopup runs, because ClosePopup reads that field.
Imports System.ComponentModel.DataAnnotations
Imports Telerik.Windows.Controls.Input
Imports System.ComponentModel.DataAnnotations.Schema
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Collections.ObjectModel
Imports System.Security
Imports Valvivio.ResourceTools
Imports Valvivio.DAL
Imports Valvivio.Enums
Imports Telerik.Windows.Controls


Partial Public Class CardFormatSetup
    Inherits System.Windows.Controls.UserControl

    'Fields
    Private clickSenderPopup As System.Windows.Controls.Primitives.Popup

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Refresh(False) runs before UpdatePermissionBindings so that the bindings being re-evaluated
    ''' see the reloaded collection; Refresh and the concurrency "Yes" path pass True instead.
    ''' </summary>
    Private Sub CardFormatSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AddCardFormatButton.Focus()
        ApplicationSettings.CardFormats.Refresh(False)
        UpdatePermissionBindings()
    End Sub


    ''' <summary>
    ''' Toggles the IsEnabled bindings for applicable buttons and controls on the CardFormatDetails GroupBox that use CanWrite permission to control read only access.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ' ItemsSource is Nothing until the list is bound, in which case the delete button loop is
        ' skipped entirely.
        Dim items As IEnumerable = CardFormatListBox.ItemsSource
        If items IsNot Nothing Then
            For Each dr In items
                ' ContainerFromItem returns Nothing for items whose ListBoxItem has not been
                ' generated, so those rows are skipped and only visible containers get their
                ' delete button re-evaluated.
                Dim itemContainer As ListBoxItem = TryCast(CardFormatListBox.ItemContainerGenerator.ContainerFromItem(dr), ListBoxItem)
                If itemContainer Is Nothing Then Continue For
                ' The button is found by the name "DeleteButton" inside the item container, so
                ' renaming it in the item template would silently stop this refresh.
                Dim deleteButton As Button = itemContainer.ChildrenOfType(Of Button)()?.FirstOrDefault(Function(x) x.Name = "DeleteButton")
                If deleteButton IsNot Nothing Then
                    deleteButton.GetBindingExpression(IsEnabledProperty).UpdateTarget()
                End If
            Next
        End If
        If CardFormatDetails.DataContext IsNot Nothing Then
            ' The format is captured before the DataContext binding is re-evaluated, so
            ' RefreshIsAssigned acts on the format that was shown even if the refreshed
            ' DataContext is a different object.
            Dim SelectedCardFormat As CardFormat = TryCast(CardFormatDetails.DataContext, CardFormat)
            CardFormatDetails.GetBindingExpression(DataContextProperty).UpdateTarget()
            If SelectedCardFormat IsNot Nothing Then
                SelectedCardFormat.RefreshIsAssigned()
            End If
        End If
        ' This re-evaluates the DataContext binding whether or not a format is selected, which the
        ' block above only does when one is.
        BindingOperations.GetBindingExpressionBase(CardFormatDetails, DataContextProperty).UpdateTarget()
        BindingOperations.GetBindingExpressionBase(MageneticStripeControls, IsEnabledProperty).UpdateTarget()
        ' Only direct children of SharedDetails of type TextBox, Grid or ComboBox are visited;
        ' elements nested deeper keep their old IsEnabled value unless their container's binding
        ' covers them.
        For Each UiElement As Object In SharedDetails.Children
            Dim be As BindingExpression = Nothing
            If TypeOf UiElement Is TextBox Then
                be = DirectCast(UiElement, TextBox).GetBindingExpression(IsEnabledProperty)
            ElseIf TypeOf UiElement Is Grid Then
                be = DirectCast(UiElement, Grid).GetBindingExpression(IsEnabledProperty)
            ElseIf TypeOf UiElement Is ComboBox Then
                be = DirectCast(UiElement, ComboBox).GetBindingExpression(IsEnabledProperty)
            End If
            If be IsNot Nothing Then
                be.UpdateTarget()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Handles the Click event for the delete Card Format button. Deletes the associated Card Format.
    ''' </summary>
    ''' <remarks>Adds a confirm delete dialog.</remarks>
    Private Sub DeleteCardFormat_Click(sender As Object, e As RoutedEventArgs)
        ' The connection is checked before asking for confirmation, so the user is never asked to
        ' confirm a delete that cannot reach the database.
        If Not DbExtensions.DatabaseState.CanConnect Then
            System.Windows.MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Dim ErrorTitle As String = LocalizationExtension.GetResource("CardFormat")
            Try
                ' sender is late-bound here; if its DataContext is not a CardFormat, cf is Nothing
                ' and the cf.Name access below ends in the generic Exception handler, which logs
                ' it.
                Dim cf As CardFormat = TryCast(sender.DataContext, CardFormat)
                If HelperFunctions.ConfirmDelete(ErrorTitle, cf.Name, ErrorTitle, True) Then
                    ' Removal only happens after the user confirms; a declined dialog leaves the
                    ' collection untouched.
                    ApplicationSettings.CardFormats.Remove(cf)
                End If
            Catch ioe As InvalidOperationException
                System.Windows.MessageBox.Show(ioe.Message, ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch SE As SecurityException
                System.Windows.MessageBox.Show(String.Format(LocalizationExtension.GetResource("NoPermissionToDelete"), Utils.GetResource("CardFormat")), ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As ValvivioDatabaseConnectionLostException
                System.Windows.MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionDeleteFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
                Dim message As String = LocalizationExtension.GetResource("DeleteError")
                ' The log entry is "Delete Error", a newline, ex.ToString, another newline, then
                ' the stack trace, because {1} is reused for both line breaks.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                System.Windows.MessageBox.Show(message, ErrorTitle, MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If

    End Sub


    ''' <summary>
    ''' Validates the card formats and saves them.
    ''' </summary>
    Public Function Save() As Boolean
        Dim success As Boolean = False
        ' Only principals in the "Master" role may save. If the current principal is not a
        ' ValvivioPrincipal, TryCast gives Nothing and the IsInRole call throws out of Save, since
        ' no Try surrounds it.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Master") Then
            Dim title As String = LocalizationExtension.GetResource("CardFormats")
            Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), title)
            System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If
        Dim ErrorTitle As String = LocalizationExtension.GetResource("CardFormat")
        If Not DbExtensions.DatabaseState.CanConnect Then
            System.Windows.MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Return success
        End If

        Dim ErrorMessages As New List(Of String)
        Dim explicitErrors As New List(Of ValvivioValidationError)
        ' Or, not OrElse, is used so that both validations always run; explicitErrors is therefore
        ' filled even when the control's own validation has already failed.
        If Not ValidationHelper.IsValid(CardFormatDetails, ErrorMessages) Or Not ApplicationSettings.CardFormats.Validate(explicitErrors) Then
            ' Feeding the collection's errors back to the bindings lets the offending fields in
            ' CardFormatDetails show their error state alongside the message box.
            ValidationHelper.RevalidateBindings(CardFormatDetails, explicitErrors)
            For Each validationError As ValvivioValidationError In explicitErrors

                Dim errorMessage As String = validationError.ErrorMessage
                ' errorMessage is overwritten on each pass, so only the last property name decides
                ' the prefix; with PropertyNames {"Name","Length"} and a resource for "Length",
                ' the result is "Length: <message>".
                If validationError.PropertyNames.Count > 0 Then
                    For Each PropertyName As String In validationError.PropertyNames

                        Dim propertyDisplayName As String = LocalizationExtension.GetResource(PropertyName)
                        If String.IsNullOrEmpty(propertyDisplayName)
                            ' The GetProperty check guards the late-bound Instance.Name call, so
                            ' types without a Name property fall through to the type-name prefix
                            ' instead of throwing.
                            If validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                                errorMessage = String.Format("{0}: {1}", validationError.Instance.Name, validationError.ErrorMessage)
                            Else
                                Dim typeName As String = LocalizationExtension.GetResource(validationError.Instance.GetType.Name)
                                ' A lookup result that is empty or contains "?" is treated as
                                ' missing and replaced by the raw type name, e.g. "CardFormat:
                                ' <message>".
                                If String.IsNullOrEmpty(typeName) OrElse typeName.Contains("?")
                                    typeName = validationError.Instance.GetType.Name
                                End If
                                errorMessage = String.Format("{0}: {1}", typeName, validationError.ErrorMessage)
                            End If
                        Else
                            errorMessage = String.Format("{0}: {1}", propertyDisplayName, validationError.ErrorMessage)
                        End If

                    Next
                ElseIf validationError.Instance.GetType().GetProperty("Name") IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(validationError.Instance.Name) Then
                    errorMessage = String.Format("{0}: {1}", validationError.Instance.Name, validationError.ErrorMessage)
                Else
                    Dim typeName As String = LocalizationExtension.GetResource(validationError.Instance.GetType.Name)
                    If String.IsNullOrEmpty(typeName) OrElse typeName.Contains("?")
                        typeName = validationError.Instance.GetType.Name
                    End If
                    errorMessage = String.Format("{0}: {1}", typeName, validationError.ErrorMessage)
                End If
                ' ErrorMessages already holds the control's messages from IsValid, so identical
                ' text from either source appears only once.
                If Not ErrorMessages.Contains(errorMessage) Then
                    ErrorMessages.Add(errorMessage)
                End If
            Next

            ' The messages are shown one per line in a single box rather than one box per error.
            Dim builder As New StringBuilder()
            For Each ErrorMessage As String In ErrorMessages
                builder.AppendLine(ErrorMessage)
            Next
            System.Windows.MessageBox.Show(builder.ToString(), LocalizationExtension.GetResource("CardFormats"), MessageBoxButton.OK, MessageBoxImage.Error)
        Else
            Try
                ApplicationSettings.SaveCardFormats()
                ' success becomes True only if SaveCardFormats returns without throwing.
                success = True
            Catch ex As ValvivioValidationException
                ValidationHelper.RevalidateBindings(CardFormatDetails, ex.InvalidPropertyErrors)
                System.Windows.MessageBox.Show(ex.Message, LocalizationExtension.GetResource("CardFormats"), MessageBoxButton.OK, MessageBoxImage.Error)

            Catch SE As SecurityException
                Dim title As String = LocalizationExtension.GetResource("CardFormats")
                Dim message As String = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), title)
                System.Windows.MessageBox.Show(message, title, MessageBoxButton.OK, MessageBoxImage.Error)

            Catch ex As ValvivioConcurrencyException
                Dim ConcurrencyFailTitle As String = LocalizationExtension.GetResource("ConcurrencyExceptionTitle")
                Dim ConcurrencyFailMessage As String = LocalizationExtension.GetResource("ConcurrencyExceptionMessage")
                ' Choosing No reloads with Refresh(False) and Save returns False; choosing Yes
                ' reloads with Refresh(True) and retries, so Save returns whatever the retry
                ' returns. Each further conflict prompts again, so recursion continues only while
                ' the user keeps answering Yes.
                Dim result As MessageBoxResult = System.Windows.MessageBox.Show(ConcurrencyFailMessage, ConcurrencyFailTitle, MessageBoxButton.YesNo, MessageBoxImage.Warning)
                If result = MessageBoxResult.No Then
                    ApplicationSettings.CardFormats.Refresh(False)
                Else
                    ApplicationSettings.CardFormats.Refresh(True)
                    success = Save()
                End If
            Catch ex As ValvivioDatabaseConnectionLostException
                System.Windows.MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"), LocalizationExtension.GetResource("DatabaseConnectionLost"), MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As InvalidOperationException
                System.Windows.MessageBox.Show(ex.Message, LocalizationExtension.GetEnumResource("CardFormats"), MessageBoxButton.OK)
            Catch ex As Exception
                Dim message As String = LocalizationExtension.GetResource("SaveError")
                ' Same log layout as the delete handler: label, newline, exception text, newline,
                ' stack trace.
                ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Save Error", System.Environment.NewLine, ex.ToString, ex.StackTrace))
                System.Windows.MessageBox.Show(message, LocalizationExtension.GetResource("CardFormats"), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try
        End If
        Return success
    End Function

    ''' <summary>
    ''' Verifies that the user wants to exit and asks if they want to save
    ''' </summary>
    ''' <returns>True if the operation succeeds</returns>
    Public Function ConfirmExit() As Boolean
        ' Starts as True so that an unmodified or missing collection lets the exit proceed without
        ' any prompt.
        Dim success As Boolean = True
        If ApplicationSettings.CardFormats IsNot Nothing Then
            If ApplicationSettings.CardFormats.WasModified Then
                Select Case System.Windows.MessageBox.Show(LocalizationExtension.GetResource("SaveChangesQuestion"), LocalizationExtension.GetResource("ConfirmExit"), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
                    Case MessageBoxResult.Yes
                        ' The WaitCursor is disposed at End Using, which ends the wait state even
                        ' if Save throws.
                        Using New WaitCursor
                            success = Save()
                        End Using
                    Case MessageBoxResult.No
                        Using New WaitCursor
                            ' Answering No discards the pending edits and keeps success True, so
                            ' the exit goes ahead.
                            ApplicationSettings.CardFormats.RejectChanges()
                        End Using
                    Case Else
                        ' Cancel, or closing the dialog, returns False so that the caller can
                        ' abort the exit.
                        success = False
                End Select
            End If
        End If
        Return success
    End Function

    ''' <summary>
    ''' Refreshes the current list
    ''' </summary>
    Public Sub Refresh()
        If ApplicationSettings.CardFormats IsNot Nothing Then

            ' Passes True, the same argument used before the concurrency retry in Save.
            ApplicationSettings.CardFormats.Refresh(True)
        End If
    End Sub

    ''' <summary>
    ''' Creates a card format of the selected type and selects it in the card format list.
    ''' </summary>
    ''' <param name="sender">Button</param>
    ''' <param name="e">Click event</param>
    Private Sub AddCardFormatButton_Click(sender As Object, e As RoutedEventArgs)
        ' The DataContext is supplied by CardFormatTypes_PreviewMouseDown and may be either a
        ' DataRowView or a bare DataRow. If it is neither, dr stays Nothing and the dr.Item call
        ' below throws.
        Dim row As System.Data.DataRowView = TryCast(DirectCast(sender, FrameworkElement).DataContext, System.Data.DataRowView)

        Dim dr As System.Data.DataRow
        If (row IsNot Nothing) Then
            dr = row.Row
        Else
            dr = TryCast(CType(sender, FrameworkElement).DataContext, System.Data.DataRow)
        End If
        Dim formatType As Enums.CardFormatTypes
        ' Item returns Object, so Object.Equals compares the boxed Guid. An empty ID selects the
        ' MagneticStripe type, any other ID (a default Wiegand format) the Wiegand type; the ID is
        ' passed on to Create either way.
        If Object.Equals(dr.Item("ID"), Guid.Empty) Then
            formatType = Enums.CardFormatTypes.MagneticStripe
        Else
            formatType = Enums.CardFormatTypes.Wiegand
        End If
        ' Selecting the new format right after creating it makes the details panel, bound to the
        ' list's selection, switch to it.
        Dim cf As CardFormat = ApplicationSettings.CardFormats.Create(formatType, dr.Item("ID"))
        CardFormatListBox.SelectedItem = cf
    End Sub

    ''' <summary>
    ''' Moves the selection in the card format type list with the Up and Down keys without having to open the popup.
    ''' </summary>
    Private Sub CardFormatTypes_KeyDown(sender As Object, e As KeyEventArgs)
        ' sender is late-bound, and its DropDownContent list is driven directly, so the selection
        ' moves while the popup stays closed.
        If e.Key = Key.Down Then
            ' Down at the last index stays on the last index. With an empty list, SelectedIndex -1
            ' plus 1 gives 0, which is greater than -1, so the index is set to Count - 1, which is
            ' -1.
            If (sender.dropdowncontent.SelectedIndex + 1) > sender.dropdowncontent.Items.Count - 1 Then
                sender.dropdowncontent.selectedindex = sender.dropdowncontent.items.count - 1
                ' Marking the key handled in both branches keeps Down and Up from also reaching
                ' the drop-down's own key handling.
                e.Handled = True
            Else
                sender.dropdowncontent.SelectedIndex += 1
                e.Handled = True
            End If
        End If
        If e.Key = Key.Up Then
            ' Up at index 0 stays at 0, and any index below 1, including -1, ends at 0.
            If (sender.dropdowncontent.selectedindex - 1) > -1 Then
                sender.dropdowncontent.SelectedIndex -= 1
                e.Handled = True
            Else
                sender.dropdowncontent.selectedindex = 0
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Our handler for a click on a list item. Takes the clicked card format type, closes the popup and adds a card format of that type.
    ''' </summary>
    Private Sub CardFormatTypes_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)
        ' AddCardFormatButton_Click reads the type row from its sender's DataContext, so the
        ' clicked item's row is copied onto the button before the click handler is invoked with
        ' the button as sender.
        AddCardFormatButton.DataContext = CType(e.OriginalSource, FrameworkElement).ParentOfType(Of ListBoxItem)().DataContext
        ' The popup is stored before ClosePopup runs, because ClosePopup reads only this field;
        ' the popup then closes before the new format is created.
        clickSenderPopup = DirectCast(sender, FrameworkElement).ParentOfType(Of System.Windows.Controls.Primitives.Popup)()
        ClosePopup()
        AddCardFormatButton_Click(AddCardFormatButton, e)
    End Sub

    Private Sub ClosePopup()
        ' When called off the popup's UI thread, the method re-invokes itself synchronously
        ' through the popup's Dispatcher, so IsOpen is only ever set on the owning thread.
        If clickSenderPopup.Dispatcher.CheckAccess Then
            clickSenderPopup.IsOpen = False
        Else
            clickSenderPopup.Dispatcher.Invoke(New ClosePopupDelegate(AddressOf ClosePopup), DispatcherPriority.Normal)
        End If
    End Sub
    Private Delegate Sub ClosePopupDelegate()

    Private Delegate Sub AddItemDelegate(ByVal optField As OptionalField, ByVal list As ObservableCollection(Of OptionalField))
    Private Delegate Sub RemoveItemDelegate(ByVal optField As OptionalField, ByVal list As ObservableCollection(Of OptionalField))

    ''' <summary>
    ''' Leaving e.Accepted at its default of True keeps every card format type in the view.
    ''' </summary>
    Private Sub CardFormatTypeViewSource_Filter(sender As Object, e As FilterEventArgs)
    End Sub
End Class
