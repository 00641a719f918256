' A WPF user control that edits the elevator controller (ECU) bound as its DataContext. Each time
' the data context changes, the control moves its ModifiedMaskDeleted subscription to the new ECU.
' It also enables the bank-change button only when the site has more than one bank and the current
' principal holds the Edit-Hardware role. The bank-change click validates the parent grid and the
' ECU's bank, then shows a styled selection dialog fed by a view model, then moves the ECU,
' reporting each kind of failure in a message box. Further handlers add or remove a disconnected
' mask, and a filter hides the Disabled subtype from a list of choices.
Imports System.Text
Imports System.Threading
Imports System.Windows.Threading
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class ElevatorSetup
    Inherits UserControl

#Region "Properties"

    Public Property ParentGrid As Grid

    ''' <summary>
    ''' Its source is set in the Initialized handler, and ChangeBank_Click looks up
    ''' "changeBankStyle" here, so that handler must run before any dialog is built.
    ''' </summary>
    Private _dialogStylesDictionary As ResourceDictionary = New ResourceDictionary()
#End Region

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub ElevatorSetup_Initialized(sender As Object, _
                                    e As EventArgs) Handles Me.Initialized

        _dialogStylesDictionary.Source = New Uri("pack://application:,,,/Resources/ValvivioDialogStyles.xaml")

    End Sub

    Private Sub ElevatorSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' The stack panel must carry an IsEnabled binding, since GetBindingExpression returns Nothing
    ''' when there is none.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        'Update bindings with permissions
        Me.ElevatorStackPanel.GetBindingExpression(UIElement.IsEnabledProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Holds the ECU whose ModifiedMaskDeleted event is currently handled, so the handler can be
    ''' detached when the data context moves on.
    ''' </summary>
    Dim _tempECU As ECU

    Private Sub ElevatorSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        ' Detaching first means a control reused for several ECUs reacts only to the ECU it
        ' currently shows.
        If _tempECU IsNot Nothing Then
            RemoveHandler _tempECU.ModifiedMaskDeleted, AddressOf Me.ModifiedMaskDeleted
            _tempECU = Nothing
        End If

        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is ECU Then

            _tempECU = CType(Me.DataContext, ECU)

            If _tempECU IsNot Nothing Then
                AddHandler _tempECU.ModifiedMaskDeleted, AddressOf Me.ModifiedMaskDeleted
            End If

            ' For example, a site with two banks and a user in Edit-Hardware enables the button,
            ' while one bank or a missing role disables it; a non-ECU context leaves the button as
            ' it was.
            If CType(Me.DataContext, ECU).Parent.Banks.Count > 1 AndAlso (TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)).IsInRole("Edit-Hardware") Then
                Me.ChangeBank.IsEnabled = True
            Else
                Me.ChangeBank.IsEnabled = False
            End If
        End If
    End Sub

    Private Sub ChangeBank_Click(sender As Object, e As RoutedEventArgs) Handles ChangeBank.Click

        Dim errorMessage As New List(Of String)
        Dim List As New List(Of ValvivioValidationError)
        Dim ecuToMove As ECU = TryCast(DataContext, ECU)


        ' Or rather than OrElse makes both checks run, so both error lists are filled even when
        ' the grid check already failed.
        If Not ValidationHelperOld.IsValid(Me.ParentGrid, errorMessage) Or Not ecuToMove.Bank.Validate(List) Then

            ' Bank errors are formatted as "instance: message" and merged into the grid messages,
            ' skipping exact duplicates.
            For Each propErr As ValvivioValidationError In List
                Dim listErr As String = $"{propErr.InstanceName}: {propErr.ErrorMessage}"

                'Add error message but don't allow duplicates if a property error is also a site profile error
                If Not errorMessage.Contains(listErr) Then
                    errorMessage.Add(listErr)

                End If

            Next

            Dim messageStringBuilder As New StringBuilder()
            'Display all the error messages
            For Each err As String In errorMessage
                messageStringBuilder.AppendLine(err)

            Next

            ' Only the bank errors are marked on the grid, while the message box shows the merged
            ' text.
            ValidationHelperOld.ShowValidationErrors(Me.ParentGrid, List)
            MessageBox.Show(messageStringBuilder.ToString, GetResource("ChangeBank", Nothing), MessageBoxButton.OK,
                            MessageBoxImage.Error)

            Exit Sub

        End If

        'Create the view model that will feed the dialog
        Dim changeBankSelectionVM As New ChangeBankSelectionViewModel(ecuToMove)

        'Create the dialog window
        Dim bankSelectionDialog As New ValvivioDialogWindow With {
                                                                    .WindowStartupLocation = WindowStartupLocation.CenterScreen,
                                                                    .DataContext = changeBankSelectionVM,
                                                                    .Style = CType(_dialogStylesDictionary("changeBankStyle"), Style),
                                                                    .Title = GetResource("ChangeBank", Nothing)
                                                                }

        ' ShowDialog blocks until the dialog closes, after which the view model holds the cancel
        ' flag and the chosen bank.
        bankSelectionDialog.ShowDialog()

        'If nothing was selected or cancelled, don't do anything else
        If changeBankSelectionVM.WasCancelled OrElse changeBankSelectionVM.BankChoice Is Nothing OrElse
           Equals(ecuToMove.Bank, changeBankSelectionVM.BankChoice) Then

        Else

            ' The move runs only when the dialog was not cancelled and a bank different from the
            ' current one was chosen.
            Try
                ' The wait cursor stays up for the whole move and is disposed even when the move
                ' throws.
                Using New WaitCursor
                    Bank.MoveECUToNewBank(ecuToMove, changeBankSelectionVM.BankChoice)
                End Using
            Catch ex As ValvivioValidationException

                ' Errors raised by the move get the same formatting, de-duplication, grid marking
                ' and message box as the validation path.
                For Each propErr As ValvivioValidationError In ex.InvalidPropertyErrors
                    Dim listErr As String = $"{propErr.InstanceName}: {propErr.ErrorMessage}"

                    'Add error message but don't allow duplicates if a property error is also a site profile error
                    If Not errorMessage.Contains(listErr) Then
                        errorMessage.Add(listErr)

                    End If
                Next

                Dim messageStringBuilder As New StringBuilder()

                'Display all the error messages
                For Each err As String In errorMessage
                    messageStringBuilder.AppendLine(err)

                Next

                ValidationHelperOld.ShowValidationErrors(Me.ParentGrid, ex.InvalidPropertyErrors)

                MessageBox.Show(messageStringBuilder.ToString, GetResource("ChangeBank", Nothing), MessageBoxButton.OK,
                                MessageBoxImage.Error)
                Exit Sub

            Catch itemAlreadyDeleted As ItemAlreadyDeleted

                ' The item was deleted elsewhere, so the user is told and the site's banks are
                ' refreshed to drop the stale entry.
                Dim v_Caption As Object = GetResource("ItemDeleted", Nothing)
                Dim v_Message As Object = GetResource("DevicesDeleted", Nothing)
                MessageBox.Show(v_Message, v_Caption, MessageBoxButton.OK, MessageBoxImage.Information)

                'Refresh banks because this is the parent of the tree entry id being deleted
                CType(ecuToMove.Parent, Site).Banks.Refresh(False)
                Exit Sub
            Catch ex As Exception
                ' Any other failure is logged with the full exception text and shown as a generic
                ' save error.
                Dim errorMsg As String = GetResource("SaveError", Nothing)

                'Log Error
                ErrorManagement.LogError("Save Error" + Environment.NewLine + ex.ToString + Environment.NewLine + ex.StackTrace)

                MessageBox.Show(errorMsg, GetResource("ChangeBank", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)

                Exit Sub
            End Try

        End If
    End Sub

#Region "Status Values"
    ''' <summary>
    ''' Filter for a collection view of ECUSubType values, which accepts every value except
    ''' Disabled, so Disabled never shows as a choice.
    ''' </summary>
    Private Sub StateValuesCVS_Filter(sender As System.Object, e As FilterEventArgs)

        Dim devSubType As Enums.ECUSubType = CType(e.Item, Enums.ECUSubType)
        Select Case devSubType
            Case Enums.ECUSubType.Disabled
                e.Accepted = False
            Case Else
                e.Accepted = True
        End Select
    End Sub
#End Region

#Region "KONE Settings"

    ''' <summary>
    ''' Adds a KONE disconnected mask to KONE
    ''' </summary>
    Private Sub AddDisconnectedMask(sender As Object, e As RoutedEventArgs)
        ' sender is typed Object, so DataContext is resolved late-bound at run time, and a sender
        ' lacking that member throws here.
        Dim elev As ECU = TryCast(sender.DataContext, ECU)

        If elev IsNot Nothing Then
            Try
                ' A mask is created only when the collection exists and is empty, so repeated
                ' clicks never add a second disconnected mask.
                If elev.Masks IsNot Nothing AndAlso elev.Masks.Count = 0 Then
                    elev.CreateDisconnectedMask()
                End If
            Catch ex As Exception
                Dim errorMsg As String = GetResource("DisconnectedMaskAddError", Nothing)

                'Log Error
                ErrorManagement.LogError("Disconnected Mask Add Error" + Environment.NewLine + ex.ToString + Environment.NewLine + ex.StackTrace)

                MessageBox.Show(errorMsg, GetResource("DisconnectedMask", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
            End Try

        End If
    End Sub

    Private Sub RemoveDisconnectedMask(sender As Object, e As RoutedEventArgs)
        Dim elev As ECU = TryCast(sender.DataContext, ECU)

        If elev IsNot Nothing Then
            ' Unlike the add handler, exceptions from the delete are not caught here.
            elev.DeleteDisconnectedMask()
        End If
    End Sub

    Private Sub ModifiedMaskDeleted()
        ' Raised by the tracked ECU, this shows a localized notice captioned with the assembly
        ' title.
        MessageBox.Show(GetResource("DisconnectedMaskDeleted", Nothing), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
    End Sub

#End Region

End Class
