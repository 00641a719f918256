' Shows one transaction's response instruction and lets the user open its map, view linked video,
' print a report and save a response comment. The Loaded handler takes the Transaction from
' DataContext and enables buttons. UpdateResponse then records the comment text and status. Save
' and the Closing handler compare against that record to decide whether to create a response or
' ask to save. Save checks the edit role, persists the transaction and handles concurrency
' conflicts by asking the user. ResponseEnabledConverter returns False without the edit role or
' for a closed transaction, while Status_Filter drops the Disabled status.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Telerik.Windows.Controls
Imports Valvivio.Enums
Imports Valvivio.DAL
Imports Valvivio.ResourceTools

Public Class ResponseInstructionWindow
    Inherits Window
    ''' <summary>
    ''' Set only in the Loaded handler from DataContext; every other handler dereferences it, so
    ''' they rely on Loaded having run with a Transaction as DataContext.
    ''' </summary>
    Private CurrentTransaction As Transaction
    ''' <summary>
    ''' Comment text as last recorded by UpdateResponse; Save and Closing compare
    ''' ResponseComment.Text against it to detect an edit.
    ''' </summary>
    Private OldResponse As String
    ''' <summary>
    ''' Status as last recorded by UpdateResponse; Closing treats any difference from the current
    ''' status as an unsaved change.
    ''' </summary>
    Private OldStatus As TransactionStatus

    Public Sub New()
        InitializeComponent()
        Me.ResizeMode = Windows.ResizeMode.NoResize

    End Sub

    Private Sub ResponseInstructionWindow_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' The map button needs an instruction with a map; the video button needs an instruction
        ' and a non-Nothing VideoAction on the transaction, so video stays disabled whenever the
        ' instruction is missing.
        CurrentTransaction = TryCast(Me.DataContext, Transaction)
        If CurrentTransaction.ResponseInstruction Is Nothing Then
            ShowMapButton.IsEnabled = False
            ShowVideoButton.IsEnabled = False
        Else
            If CurrentTransaction.ResponseInstruction.Map Is Nothing Then
                ShowMapButton.IsEnabled = False
            Else
                ShowMapButton.IsEnabled = True
            End If
            If CurrentTransaction.VideoAction Is Nothing Then
                ShowVideoButton.IsEnabled = False
            Else
                ShowVideoButton.IsEnabled = True
            End If
        End If

        ' Records the initial comment and status here, so closing without edits does not trigger
        ' the save prompt.
        UpdateResponse()

    End Sub

    ''' <summary>
    ''' Reuses a dialog that already shows this exact Map, reloading and activating it; otherwise
    ''' builds a read-only map view in a new dialog sized to the map but clamped to the screen.
    ''' </summary>
    Private Sub ShowMapButton_Click(sender As Object, e As RoutedEventArgs) Handles ShowMapButton.Click

        Dim Map As Map
        Dim AuroraDialog As ValvivioDialogWindow = Nothing
        Dim AuroraMap As AuroraMap
        Dim NewAuroraDialog As ValvivioDialogWindow

        'check for selected instruction and display
        If CurrentTransaction.ResponseInstruction Is Nothing Then
            Exit Sub
        End If

        If CurrentTransaction.ResponseInstruction.Map Is Nothing Then
            Exit Sub
        End If

        Map = CurrentTransaction.ResponseInstruction.Map

        ' Scans all open application windows; the first dialog whose AuroraMap holds the same Map
        ' wins.
        For Each CurrentWindow In Application.Current.Windows
            If TypeOf CurrentWindow Is ValvivioDialogWindow Then
                If TypeOf CurrentWindow.Content Is AuroraMap Then
                    ' Is compares references, so a different object describing the same map does
                    ' not match and a second window opens.
                    If CType(CurrentWindow.Content, AuroraMap).Map Is Map Then
                        AuroraDialog = CType(CurrentWindow, ValvivioDialogWindow)
                        Exit For
                    End If
                End If
            End If
        Next
        If AuroraDialog IsNot Nothing Then
            ' Resetting Site and calling Load again refreshes the existing view before it is
            ' brought forward.
            CType(AuroraDialog.Content, AuroraMap).Site = Map.Parent
            CType(AuroraDialog.Content, AuroraMap).Load(Map)
            AuroraDialog.Activate()

        Else
            AuroraMap = New AuroraMap
            ' Read-only is set before Load so the view is never editable here.
            AuroraMap.SetValue(AuroraTemplate.ReadOnlyProperty, True)
            AuroraMap.Site = Map.Parent
            AuroraMap.Load(Map)
            NewAuroraDialog = New ValvivioDialogWindow()
            ' Manual sizing lets the explicit Height and Width below take effect instead of sizing
            ' to content.
            NewAuroraDialog.SizeToContent = SizeToContent.Manual
            ' Example: a 900-high map on a 1050 maximized height gets 900; a 1200-high map gets
            ' 1050 - 6 - 2 * BorderWidth, which is 1042 when BorderWidth is 1. Width is clamped
            ' the same way.
            If Map.Height < SystemParameters.MaximizedPrimaryScreenHeight Then
                NewAuroraDialog.Height = Map.Height
            Else
                NewAuroraDialog.Height = SystemParameters.MaximizedPrimaryScreenHeight - 6 - 2 * SystemParameters.BorderWidth
            End If
            If Map.Width < SystemParameters.MaximizedPrimaryScreenWidth Then
                NewAuroraDialog.Width = Map.Width
            Else
                NewAuroraDialog.Width = SystemParameters.MaximizedPrimaryScreenWidth - 6 - 2 * SystemParameters.BorderWidth
            End If
            NewAuroraDialog.Title = Map.Name
            NewAuroraDialog.Content = AuroraMap
            NewAuroraDialog.Show()
        End If
    End Sub

    ''' <summary>
    ''' Opens one viewer per video action, each given the action's camera number and the transaction
    ''' date; several manufacturers share ShowOpenEye, and a device type with no Case is skipped
    ''' with no message.
    ''' </summary>
    Private Sub ShowVideoButton_Click(sender As Object, e As RoutedEventArgs) Handles ShowVideoButton.Click

        For Each CurrentAction In CurrentTransaction.VideoAction
            Select Case CurrentAction.VideoDevice.Type
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Exacq
                    DisplayDVRHelper.ShowExacqDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Avigilon
                    DisplayDVRHelper.ShowAvigilonDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Milestone
                    DisplayDVRHelper.ShowMilestone(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.OpenEye, Valvivio.Enums.VideoDeviceManufacturerEnum.AmericanDynamics,
                    Valvivio.Enums.VideoDeviceManufacturerEnum.OpenEyeBRS, Valvivio.Enums.VideoDeviceManufacturerEnum.VSR2, Valvivio.Enums.VideoDeviceManufacturerEnum.NUUO
                    DisplayDVRHelper.ShowOpenEye(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.OpenEyeOWS
                    DisplayDVRHelper.ShowOpenEyeOwsDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.i3International
                    DisplayDVRHelper.Showi3InternationalDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.ONSSI
                    DisplayDVRHelper.ShowONSSIDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.ValvivioSpec
                    DisplayDVRHelper.ShowValvivioSpecDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Salient
                    DisplayDVRHelper.ShowSalientDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Hikvision
                    DisplayDVRHelper.ShowHikvisionDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Wavestore
                    DisplayDVRHelper.ShowWavestoreDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.MarchNetworks
                    DisplayDVRHelper.ShowMarchNetworksDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
                Case Valvivio.Enums.VideoDeviceManufacturerEnum.Vivotek
                    DisplayDVRHelper.ShowVivotekDVR(CurrentAction.VideoDevice, CurrentAction.Camera.Number, CurrentTransaction.Date)
            End Select
        Next
    End Sub

    Private Sub PrintButton_Click(sender As Object, e As RoutedEventArgs) Handles PrintButton.Click

        ' Opens a maximized, modal report viewer for the current transaction; ShowDialog blocks
        ' until the viewer closes.
        Dim ReportViewerDialog As New ValvivioDialogWindow With {.Title = CStr(LocalizationExtension.GetResource("ValvivioAuroraReportViewer", Nothing)),
                                                                .Content = New ReportViewerPage(CurrentTransaction),
                                                                .WindowStartupLocation = Windows.WindowStartupLocation.CenterOwner,
                                                                .WindowState = Windows.WindowState.Maximized}
        ReportViewerDialog.ShowDialog()

    End Sub

    Private Sub SaveButton_Click(sender As Object, e As RoutedEventArgs) Handles SaveButton.Click
        Save()
    End Sub
    ''' <summary>
    ''' Handles Save logic
    ''' </summary>
    Private Sub Save()
        ' The role is checked on every save because Closing also calls Save. The current principal
        ' must be a ValvivioPrincipal.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then
            ' The localized message takes the window title as its format argument.
            HelperFunctions.DisplayErrorMessage(CStr(String.Format(LocalizationExtension.GetResource("NoPermissionToEdit", Nothing), Me.Title)), Title)
        Else
            Try
                Using New WaitCursor
                    ' A response is created only when none exists and the comment differs from the
                    ' recorded text; when a response already exists, nothing is created and the
                    ' transaction is still saved, for example to keep a status change.
                    If CurrentTransaction.Response Is Nothing Then
                        If Not OldResponse.Equals(ResponseComment.Text) Then
                            CurrentTransaction.Response = CurrentTransaction.CreateTransactionResponse(ResponseComment.Text)
                        End If
                    End If
                    ' Runs even when nothing changed.
                    CurrentTransaction.Save()
                End Using
                ' Re-records comment and status after a successful save, so Closing no longer sees
                ' them as changed.
                UpdateResponse()
            Catch ex As InvalidOperationException
                ' This message is shown as-is and not logged, unlike the general case below.
                HelperFunctions.DisplayErrorMessage(ex.Message, Title)
            Catch ex As ValvivioConcurrencyException
                Dim Caption = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionTitle", Nothing))
                Dim Message = CStr(LocalizationExtension.GetResource("ConcurrencyExceptionMessage", Nothing))
                ' On No the transaction is refreshed with False and not saved; on Yes it is
                ' refreshed with True and saved once more. Neither branch re-records on the No
                ' path, so Closing may still prompt afterwards.
                If MessageBox.Show(Message, Caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                    CurrentTransaction.Refresh(False)
                Else
                    CurrentTransaction.Refresh(True)
                    Try
                        CurrentTransaction.Save()
                        UpdateResponse()
                    Catch retryEx As Exception
                        ' A failed retry is logged and shown the same way as any other save error.
                        HelperFunctions.DisplayExceptionMessageLogError("Save Error", CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, retryEx)
                    End Try
                End If
            Catch ex As Exception
                HelperFunctions.DisplayExceptionMessageLogError("Save Error", CStr(LocalizationExtension.GetResource("SaveError", Nothing)), Title, ex)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Displays the last update information on windows open
    ''' </summary>
    Private Sub UpdateResponse()
        If CurrentTransaction.Response Is Nothing Then
            ' Hidden keeps the block's layout space, so the window does not shift when the text
            ' appears.
            LastUpdateTextBlock.Visibility = Visibility.Hidden
        Else
            ' Builds two resource strings (the second lowercased), the last-update time, a
            ' localized "By" and the user who made the last update.
            LastUpdateTextBlock.Text = String.Format("{0} {1}: {2} {3} {4}",
                                                Utils.GetResource("LastUpdate"),
                                                Utils.GetResource("On1").ToLower(),
                                                CurrentTransaction.Response.LastUpdate,
                                                LocalizationExtension.GetResource("By", Nothing),
                                                CurrentTransaction.Response.LastUpdateBy)
            LastUpdateTextBlock.Visibility = Visibility.Visible
        End If

        ' This record is the baseline that Save and Closing compare against.
        OldResponse = ResponseComment.Text
        OldStatus = CurrentTransaction.Status
    End Sub

    ''' <summary>
    ''' Asks to save only when the database is reachable, the user holds the edit role and status or
    ''' comment changed; e.Cancel is never set, so the window closes even if the save fails.
    ''' </summary>
    Private Sub ResponseInstructionWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        If Not DbExtensions.DatabaseState.CanConnect Then Return
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-TransactionResponse") Then Return
        If OldStatus <> CurrentTransaction.Status OrElse Not OldResponse.Equals(ResponseComment.Text) Then
            Select Case MessageBox.Show(CStr(LocalizationExtension.GetResource("SaveChangesQuestion", Nothing)), CStr(LocalizationExtension.GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNo, MessageBoxImage.Exclamation)
                Case MessageBoxResult.Yes
                    ' Save opens its own WaitCursor as well, so the two nest.
                    Using New WaitCursor
                        Save()
                    End Using
                Case MessageBoxResult.No
                    ' Answering No discards the unsaved edits on the transaction before the window
                    ' closes.
                    CurrentTransaction.RejectChanges()
            End Select
        End If
    End Sub

    Private Sub Status_Filter(sender As Object, e As FilterEventArgs)
        ' Compares as integers, so each item must convert with CInt; only the Disabled status is
        ' rejected.
        If CInt(e.Item) = CInt(TransactionStatus.Disabled) Then
            e.Accepted = False
        Else
            e.Accepted = True
        End If


    End Sub
End Class

Friend Class ResponseEnabledConverter
    Implements IValueConverter

    ''' <summary>
    ''' Returns False when the thread principal is not a ValvivioPrincipal, lacks the edit role, or
    ''' the value is a closed transaction; any other value, including Nothing, gives True for an
    ''' editor.
    ''' </summary>
    Public Function Convert(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Dim CurrentPrincipal As ValvivioPrincipal
        Dim CurrentTransaction As Transaction

        CurrentPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)
        If CurrentPrincipal Is Nothing Then Return False
        If Not CurrentPrincipal.IsInRole("Edit-TransactionResponse") Then Return False
        CurrentTransaction = TryCast(value, Transaction)
        If CurrentTransaction IsNot Nothing Then
            If CurrentTransaction.Status = TransactionStatus.Closed Then Return False
        End If
        Return True
    End Function

    Public Function ConvertBack(value As Object, targetType As System.Type, parameter As Object, culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        ' One-way only; any binding that writes back throws.
        Throw New NotImplementedException()
    End Function

End Class
