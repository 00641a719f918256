' Validates and saves whichever hardware record is being edited on the setup page: an access
' control unit, an elevator bank, a door group of either kind, a video device or an intrusion
' unit. Save resolves the active tab name and checks the database connection and the
' "Edit-Hardware" role. It then picks the bound record for that tab, merges control-level and
' model-level validation errors into one message box, and calls the record's own Save. Failures
' are reported through typed exception handlers. A concurrency conflict can refresh the record and
' re-enter Save for the same tab, so one user action may run the whole sequence more than once.
Imports System.Threading
Imports Valvivio.DAL
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.Devices
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports Microsoft.Win32

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page

    ''' <summary>
    ''' Returns True only when the selected record's Save call completes without throwing. Every
    ''' rejection, cancellation or handled exception returns False after showing a message. Passing
    ''' tabName lets a caller, or the concurrency retry, target a tab other than the one now on
    ''' screen.
    ''' </summary>
    Public Function Save(Optional ByVal tabName As String = "") As Boolean
        ' The Using block disposes the wait cursor on every exit, including the early Returns and
        ' the recursive retries. Each nested Save call creates and disposes its own cursor.
        Using u As New WaitCursor

            ' Assumes PanelTabs has a selected TabItem when no name is passed; otherwise the cast
            ' yields Nothing and reading Name throws.
            If String.IsNullOrEmpty(tabName) Then
                tabName = CType(PanelTabs.SelectedItem, TabItem).Name
            End If
            ' AllDoorGroupsTab only contains other tabs, so the inner DoorGroupTabs selection
            ' decides the branch. For example, outer "AllDoorGroupsTab" with inner
            ' "BestDoorGroupTab" selected resolves to "BestDoorGroupTab".
            If tabName = "AllDoorGroupsTab" Then
                tabName = CType(DoorGroupTabs.SelectedItem, TabItem).Name
            End If

            ' Starts as False and is set to True only right after a successful record Save, so
            ' every path that doesn't reach that point reports failure.
            Dim r As Boolean = False

            ' The connection check runs before the role check and before any validation, so
            ' nothing is validated or highlighted when the database can't be reached.
            If Not DatabaseState.CanConnect Then
                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                MessageBoxButton.OK, MessageBoxImage.Error)
                Return r
            End If

            Dim msgTitle As String
            Dim msgText As String

            ' Requires the current thread principal to be a ValvivioPrincipal; TryCast gives
            ' Nothing for any other principal type and the IsInRole call would then throw.
            If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Hardware") Then
                msgTitle = LocalizationExtension.GetResource("Hardware")
                msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                Return r
            End If

            ' Both lists are shared by whichever branch runs. errors is filled by the
            ' control-level IsValid check, and validationErrors by the model's own Validate.
            Dim errors As New List(Of String)
            Dim validationErrors As New List(Of ValvivioValidationError)

            ' Looked up once per call, before the branch is chosen, because every branch's
            ' concurrency handler and the door group dialogs reuse these strings.
            Dim concurrencyExceptionTitle As String = LocalizationExtension.GetResource("ConcurrencyExceptionTitle")
            Dim concurrencyExceptionMessage As String = LocalizationExtension.GetResource("ConcurrencyExceptionMessage")

            ' A tab name that matches no Case falls through with r still False and no message
            ' shown.
            Select Case tabName
                Case "ACUsTab"
                    ' The ACU comes from the view model bound to the unit details panel, not from
                    ' a list selection. Nothing happens if that binding isn't an ACUViewModel or
                    ' holds no ACU.
                    Dim ACUViewModel As ACUViewModel = TryCast(UnitDetailsContent.DataContext, ACUViewModel)

                    If ACUViewModel IsNot Nothing Then
                        Dim CurrentACU As ACU = ACUViewModel.ACU

                        If (CurrentACU IsNot Nothing) Then
                            If TypeOf CurrentACU Is ACU Then

                                ' Or, not OrElse, so both checks always run and both error lists
                                ' are complete. For example, two binding errors plus one model
                                ' error give three lines in the message instead of stopping after
                                ' the first check.
                                If Not ValidationHelperOld.IsValid(ACUsTab, errors) Or Not CurrentACU.Validate(validationErrors) Then
                                    ' This branch marks the invalid fields through
                                    ' ValidationHelperOld, while the other branches use
                                    ' ValidationHelper.RevalidateBindings.
                                    ValidationHelperOld.ShowValidationErrors(ACUsTab, validationErrors)

                                    ' Turns each model error into "InstanceName: ErrorMessage" and
                                    ' skips any text already collected, so a problem reported by
                                    ' both checks appears once.
                                    For Each er In validationErrors
                                        Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                        If Not errors.Contains(errMsg) Then
                                            errors.Add(errMsg)
                                        End If
                                    Next

                                    Dim stringBuilder As New System.Text.StringBuilder

                                    For Each err As String In errors
                                        Dim errMsg As String = err
                                        ' For these three panel types the shared messages are
                                        ' relabeled. Any occurrence of the localized SerialNumber
                                        ' text becomes the localized MACAddress text, and Password
                                        ' becomes DeviceAddress. Other panel types show the
                                        ' messages unchanged.
                                        If (CurrentACU.PanelType = PanelType.EdgeFlex) Or (CurrentACU.PanelType = PanelType.eFlex) Or
                                            (CurrentACU.PanelType = PanelType.uPass) Then
                                            errMsg = err.Replace(Utils.GetResource("SerialNumber"), Utils.GetResource("MACAddress"))
                                            errMsg = errMsg.Replace(Utils.GetResource("Password"), Utils.GetResource("DeviceAddress"))
                                        End If

                                        stringBuilder.AppendLine(errMsg)
                                    Next

                                    ' The child grids are highlighted before the message box is
                                    ' shown. The highlights stay until a later successful save
                                    ' clears them below.
                                    Call HelperFunctions.DisplayValidationErrors(doorsSetup.DoorReaderAssignmentGrid)    ' This will highlight the fields 
                                    Call HelperFunctions.DisplayValidationErrors(auxiliaryOutputsSetup.AuxiliaryOutputsSetupGrid)    ' with missing data 
                                    Call HelperFunctions.DisplayValidationErrors(inputsSetup.InputsSetupGrid)
                                    Call HelperFunctions.DisplayValidationErrors(iocbsSetup.IOCBInputsGrid)    ' with missing data 
                                    Call HelperFunctions.DisplayValidationErrors(iocbsSetup.IOCBOutputsGrid)    ' with missing data 
                                    ' The IO rule collections use the dependent-error variant
                                    ' rather than the plain grid highlighter.
                                    Call HelperFunctions.DisplayDependentValidationErrors(iocbsSetup.IOCBRules)
                                    Call HelperFunctions.DisplayDependentValidationErrors(globalIORuleSetup.GlobalIORules)

                                    Call HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUZonesGrid)    ' with missing data 
                                    Call HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUPartitionsGrid)    ' with missing data 
                                    Call HelperFunctions.DisplayValidationErrors(IntrusionSetupControl.ICUUsersGrid)    ' with missing data 

                                    MessageBox.Show(stringBuilder.ToString(), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                                Else
                                    Try
                                        ' Any exception from this call skips the resets below, so
                                        ' field highlights left by an earlier failed attempt stay
                                        ' visible.
                                        CurrentACU.Save()

                                        ' Clears the same grids and rule collections that the
                                        ' failed-validation path highlights. Keep the two lists in
                                        ' step when a grid is added or removed.
                                        Call HelperFunctions.ResetValidationErrors(doorsSetup.DoorReaderAssignmentGrid)
                                        Call HelperFunctions.ResetValidationErrors(auxiliaryOutputsSetup.AuxiliaryOutputsSetupGrid)
                                        Call HelperFunctions.ResetValidationErrors(inputsSetup.InputsSetupGrid)
                                        Call HelperFunctions.ResetValidationErrors(iocbsSetup.IOCBInputsGrid)
                                        Call HelperFunctions.ResetValidationErrors(iocbsSetup.IOCBOutputsGrid)
                                        Call HelperFunctions.ResetDependentValidationErrors(iocbsSetup.IOCBRules)
                                        Call HelperFunctions.ResetDependentValidationErrors(globalIORuleSetup.GlobalIORules)

                                        Call HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUZonesGrid)
                                        Call HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUPartitionsGrid)
                                        Call HelperFunctions.ResetValidationErrors(IntrusionSetupControl.ICUUsersGrid)
                                        r = True

                                    Catch ex As Security.SecurityException
                                        msgTitle = LocalizationExtension.GetResource("Hardware")
                                        msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                        MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                    Catch ex As ValvivioDatabaseConnectionLostException
                                        MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                                        LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                                        MessageBoxButton.OK, MessageBoxImage.Error)
                                    Catch ex As ValvivioValidationException
                                        ' Errors found during the save itself are pushed back onto
                                        ' the tab's bindings so the offending fields are marked,
                                        ' and then the exception text is shown.
                                        ValidationHelper.RevalidateBindings(ACUsTab, ex.InvalidPropertyErrors)
                                        MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                                    Catch ex As ValvivioConcurrencyException
                                        ' "No" refreshes the record and leaves r False. "Yes"
                                        ' refreshes it and re-runs Save for the same tab,
                                        ' returning that call's result. Each further conflict asks
                                        ' again, so the recursion depth follows the number of
                                        ' "Yes" answers.
                                        If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                            CurrentACU.Refresh(False)
                                        Else
                                            CurrentACU.Refresh(True)
                                            ' The retry repeats the connection, role and
                                            ' validation checks against the refreshed record.
                                            Return Save(tabName)
                                        End If
                                    Catch ex As ItemAlreadyDeleted
                                        ' A record deleted elsewhere is refreshed and the method
                                        ' returns False at once, without asking about a retry.
                                        msgTitle = LocalizationExtension.GetResource("ItemDeleted")
                                        msgText = LocalizationExtension.GetResource("DevicesDeleted")
                                        MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                        CurrentACU.Refresh(False)
                                        Return False
                                    Catch ex As NoLicensesAvailableException
                                        ' This handler uses the exception's own message with the
                                        ' application title, unlike the generic handler, which
                                        ' shows a fixed text.
                                        MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                    Catch ex As Exception
                                        ' The catch-all shows a generic message and logs the full
                                        ' exception text, including its stack trace.
                                        MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                        ErrorManagement.LogError(ex.ToString)
                                    End Try
                                End If
                            End If
                        End If
                    End If
                Case "ElevatorsTab"
                    ' The elevator bank is taken from the bank setup control's DataContext. A
                    ' binding of any other type skips the branch and returns False.
                    Dim bank As Bank = TryCast(bankSetup.DataContext, Bank)
                    If bank IsNot Nothing Then
                        ' Both checks run, as in the ACU branch. The binding errors are refreshed
                        ' from the model's list, but no panel-type relabeling is done here.
                        If Not ValidationHelper.IsValid(ElevatorsTab, errors) Or Not bank.Validate(validationErrors) Then
                            ValidationHelper.RevalidateBindings(ElevatorsTab, validationErrors)
                            For Each er In validationErrors
                                Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                If Not errors.Contains(errMsg) Then
                                    errors.Add(errMsg)
                                End If
                            Next

                            Dim stringBuilder As New System.Text.StringBuilder

                            For Each err As String In errors
                                stringBuilder.AppendLine(err)
                            Next

                            MessageBox.Show(stringBuilder.ToString(), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                        Else
                            Try
                                ' Elevator banks have no extra pre-save checks; a valid bank goes
                                ' straight to Save.
                                bank.Save()
                                r = True
                            Catch ex As Security.SecurityException
                                msgTitle = LocalizationExtension.GetResource("Hardware")
                                msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioValidationException
                                ValidationHelper.RevalidateBindings(ElevatorsTab, ex.InvalidPropertyErrors)
                                MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioConcurrencyException
                                ' Same retry contract as the ACU branch: "Yes" refreshes and
                                ' recurses on "ElevatorsTab", and "No" refreshes and returns
                                ' False.
                                If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                    bank.Refresh(False)
                                Else
                                    bank.Refresh(True)
                                    Return Save(tabName)
                                End If
                            Catch ex As ItemAlreadyDeleted
                                ' A deleted bank is refreshed and False is returned directly.
                                msgTitle = LocalizationExtension.GetResource("ItemDeleted")
                                msgText = LocalizationExtension.GetResource("DevicesDeleted")
                                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                bank.Refresh(False)
                                Return False
                            Catch ex As NoLicensesAvailableException
                                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioDatabaseConnectionLostException
                                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                                LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As Exception
                                MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                ErrorManagement.LogError(ex.ToString)
                            End Try
                        End If
                    End If

                Case "EPlexDoorGroupTab"
                    ' The door group comes from DoorGroupSetup's DataContext and must be a
                    ' DoorGroup for the branch to run.
                    Dim currentDoorGroup As DoorGroup = TryCast(DoorGroupSetup.DataContext, DoorGroup)
                    If currentDoorGroup IsNot Nothing Then
                        ' Both checks run, and their messages are merged and de-duplicated into a
                        ' single error box, as in the other branches.
                        If Not ValidationHelper.IsValid(EPlexDoorGroupTab, errors) Or Not currentDoorGroup.Validate(validationErrors) Then
                            ValidationHelper.RevalidateBindings(EPlexDoorGroupTab, validationErrors)

                            For Each er In validationErrors
                                Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                If Not errors.Contains(errMsg) Then
                                    errors.Add(errMsg)
                                End If
                            Next
                            Dim stringBuilder As New System.Text.StringBuilder

                            For Each err As String In errors
                                stringBuilder.AppendLine(err)
                            Next

                            MessageBox.Show(stringBuilder.ToString(), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                        Else
                            Try
                                ' This branch has no handler for ItemAlreadyDeleted, so such an
                                ' exception would reach the catch-all below.
                                currentDoorGroup.Save()
                                r = True
                            Catch ex As Security.SecurityException
                                msgTitle = LocalizationExtension.GetResource("Hardware")
                                msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioValidationException
                                ValidationHelper.RevalidateBindings(EPlexDoorGroupTab, ex.InvalidPropertyErrors)
                                MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioConcurrencyException
                                ' "Yes" refreshes the group and retries Save on this tab; "No"
                                ' refreshes it and leaves the result False.
                                If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                    currentDoorGroup.Refresh(False)
                                Else
                                    currentDoorGroup.Refresh(True)
                                    Return Save(tabName)
                                End If
                            Catch ex As NoLicensesAvailableException
                                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioDatabaseConnectionLostException
                                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                                LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As Exception
                                MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                ErrorManagement.LogError(ex.ToString)
                            End Try
                        End If
                    End If
                Case "BestDoorGroupTab"
                    ' The branch runs only when BestDoorGroup_Details is bound to a BestDoorGroup.
                    Dim currentDoorGroup As BestDoorGroup = TryCast(BestDoorGroup_Details.DataContext, BestDoorGroup)

                    If currentDoorGroup IsNot Nothing Then
                        ' Starts False and is passed into this group's Validate, which takes the
                        ' extra argument. It is read only after the validation error box is shown,
                        ' to decide whether to offer the overlap report.
                        Dim conflictFlag = False
                        ' Both checks run. A True conflictFlag matters only when validation also
                        ' fails, because it is read inside the failure path.
                        If Not ValidationHelper.IsValid(BestDoorGroupTab, errors) Or Not currentDoorGroup.Validate(validationErrors, conflictFlag) Then
                            ValidationHelper.RevalidateBindings(BestDoorGroupTab, validationErrors)

                            For Each er In validationErrors
                                Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                If Not errors.Contains(errMsg) Then
                                    errors.Add(errMsg)
                                End If
                            Next
                            Dim stringBuilder As New System.Text.StringBuilder

                            For Each err As String In errors
                                stringBuilder.AppendLine(err)
                            Next

                            MessageBox.Show(stringBuilder.ToString(), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)

                            ' The overlap report is offered only after the user has closed the
                            ' list of validation errors.
                            If conflictFlag Then
                                ' Only "Yes" goes on to the report; "No" and "Cancel" both end
                                ' here with r False.
                                Dim res = MessageBox.Show(LocalizationExtension.GetResource("BESTGuestRangeOverlapDetected"), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.YesNoCancel, MessageBoxImage.Error)
                                If res = MessageBoxResult.Yes Then
                                    Dim bestGuestRangeSaved = False
                                    Dim bestGuestConflictText = ""
                                    ' The dialog offers text files first. FilterIndex is 1-based,
                                    ' so 1 selects the "*.txt" entry.
                                    Dim dialog As SaveFileDialog = New SaveFileDialog()
                                    dialog.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
                                    dialog.FilterIndex = 1
                                    ' The suggested file name embeds the group name. For a group
                                    ' named "Lobby" it is "Best Guest Range Overlap for
                                    ' Lobby.txt".
                                    dialog.FileName = $"Best Guest Range Overlap for {currentDoorGroup.Name}.txt"
                                    ' ShowDialog returns a nullable Boolean, and GetValueOrDefault
                                    ' treats Nothing the same as a cancel.
                                    If dialog.ShowDialog().GetValueOrDefault() Then
                                        Try
                                            ' The conflict text is built inside the Try, so a
                                            ' failure while building it or while writing the file
                                            ' both lead to the same "UnableToSave" message.
                                            bestGuestConflictText = currentDoorGroup.GetGuestRangeConflictDetails()
                                            IO.File.WriteAllText(dialog.FileName, bestGuestConflictText)
                                            bestGuestRangeSaved = True
                                        Catch ex As Exception
                                            ' The warning reuses the concurrency exception title
                                            ' as its caption.
                                            MessageBox.Show(LocalizationExtension.GetResource("UnableToSave"), concurrencyExceptionTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                        End Try
                                    End If
                                    ' The file is opened only after a successful write.
                                    ' Process.Start with a file path lets the shell open it in
                                    ' whatever program is registered for that extension.
                                    If bestGuestRangeSaved Then
                                        Process.Start(dialog.FileName)
                                    End If
                                End If
                            End If
                        Else

                            ' Validation has passed here. doSave lets the schedule warning below
                            ' cancel the save without raising an exception.
                            Dim doSave = True

                            ' When schedules were unassigned from the group, the save needs an
                            ' explicit "Yes". "No", "Cancel" or closing the box skips the save and
                            ' leaves r False.
                            If currentDoorGroup.Schedules.SchedulesWereUnassigned Then
                                If Not MessageBox.Show(LocalizationExtension.GetResource("BestSchedulesRemovedWarningConfirm"), concurrencyExceptionTitle, MessageBoxButton.YesNoCancel) = MessageBoxResult.Yes Then doSave = False
                            End If


                            Try
                                ' The check sits inside the Try, so the handlers below only ever
                                ' see exceptions from an actual Save call.
                                If doSave Then
                                    currentDoorGroup.Save()
                                    r = True
                                End If

                            Catch ex As Security.SecurityException
                                msgTitle = LocalizationExtension.GetResource("Hardware")
                                msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioValidationException
                                ValidationHelper.RevalidateBindings(BestDoorGroupTab, ex.InvalidPropertyErrors)
                                MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioConcurrencyException
                                ' A "Yes" retry re-runs validation and also shows the
                                ' unassigned-schedules confirmation again.
                                If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                    currentDoorGroup.Refresh(False)
                                Else
                                    currentDoorGroup.Refresh(True)
                                    Return Save(tabName)
                                End If

                            Catch ex As NoLicensesAvailableException
                                MessageBox.Show(ex.Message, AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)

                            Catch ex As ValvivioDatabaseConnectionLostException
                                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                                LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As Exception
                                MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                ErrorManagement.LogError(ex.ToString)
                            End Try
                        End If
                    End If


                Case "VideoDeviceTab"
                    ' The video device is read from the details panel's DataContext; a binding of
                    ' another type skips the branch.
                    Dim currentVideoDevice As VideoDevice = TryCast(VideoDeviceDetailsContent.DataContext, VideoDevice)
                    If currentVideoDevice IsNot Nothing Then
                        ' Both checks run, and their errors are merged into one list as in the
                        ' other branches.
                        If Not ValidationHelper.IsValid(VideoDeviceTab, errors) Or Not currentVideoDevice.Validate(validationErrors) Then
                            ValidationHelper.RevalidateBindings(VideoDeviceTab, validationErrors)

                            For Each er In validationErrors
                                Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                If Not errors.Contains(errMsg) Then
                                    errors.Add(errMsg)
                                End If
                            Next

                            Dim stringBuilder As New System.Text.StringBuilder

                            For Each err As String In errors
                                stringBuilder.AppendLine(err)
                            Next

                            ' The error list is shown without a caption or icon, unlike every
                            ' other branch.
                            MessageBox.Show(stringBuilder.ToString())
                        Else
                            Try
                                currentVideoDevice.Save()
                                r = True
                            Catch ex As Security.SecurityException
                                msgTitle = LocalizationExtension.GetResource("Hardware")
                                msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioValidationException
                                ValidationHelper.RevalidateBindings(VideoDeviceTab, ex.InvalidPropertyErrors)
                                MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As ValvivioConcurrencyException
                                If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                    ' "No" refreshes and returns False; "Yes" refreshes and
                                    ' re-enters Save for "VideoDeviceTab".
                                    currentVideoDevice.Refresh(False)
                                Else
                                    currentVideoDevice.Refresh(True)
                                    Return Save(tabName)
                                End If
                            Catch ex As ValvivioDatabaseConnectionLostException
                                MessageBox.Show(LocalizationExtension.GetResource("DatabaseConnectionSaveFail"),
                                                LocalizationExtension.GetResource("DatabaseConnectionLost"),
                                                MessageBoxButton.OK, MessageBoxImage.Error)
                            Catch ex As Exception
                                MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                ErrorManagement.LogError(ex.ToString)
                            End Try
                        End If
                    End If
                Case "IntrusionTab"
                    ' The intrusion unit is the selected item of IntrusionListing, not a
                    ' DataContext, so nothing is saved when no unit is selected in the list.
                    Dim currentICU As ICU = TryCast(IntrusionListing.SelectedValue, ICU)
                    If currentICU IsNot Nothing Then
                        ' Validity is checked with ValidationHelper, but the fields are marked
                        ' through ValidationHelperOld.ShowValidationErrors.
                        If Not ValidationHelper.IsValid(IntrusionTab, errors) Or Not currentICU.Validate(validationErrors) Then
                            ValidationHelperOld.ShowValidationErrors(IntrusionTab, validationErrors)

                            For Each er In validationErrors
                                Dim errMsg As String = $"{er.InstanceName}: {er.ErrorMessage}"

                                If Not errors.Contains(errMsg) Then
                                    errors.Add(errMsg)
                                End If
                            Next

                            Dim stringBuilder As New System.Text.StringBuilder

                            For Each err As String In errors
                                stringBuilder.AppendLine(err)
                            Next

                            MessageBox.Show(stringBuilder.ToString(), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                        Else

                            ' AndAlso means the users are scanned only when at least one partition
                            ' is armed. For example, with one of two partitions armed and one
                            ' modified user, this is True. With all partitions disarmed it is
                            ' False whatever the user edits.
                            Dim usersModifiedWhileArmed = Not currentICU.Partitions.AllPartitionsDisarmed() AndAlso currentICU.Users.Where(Function(x) x.WasModified).Count > 0

                            If usersModifiedWhileArmed Then
                                ' User edits can't be saved while any partition is armed. The save
                                ' is skipped and r stays False; only disarming, not changing the
                                ' data, clears this block.
                                MessageBox.Show(LocalizationExtension.GetResource("ICUMustDisarmToSave"), LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                            Else


                                Try
                                    ' This path is reached only when validation passed and no
                                    ' modified users coexist with an armed partition.
                                    currentICU.Save()
                                    r = True
                                Catch ex As Security.SecurityException
                                    msgTitle = LocalizationExtension.GetResource("Hardware")
                                    msgText = String.Format(LocalizationExtension.GetResource("NoPermissionToEdit"), msgTitle)
                                    MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                Catch ex As ValvivioValidationException
                                    ValidationHelper.RevalidateBindings(IntrusionTab, ex.InvalidPropertyErrors)
                                    MessageBox.Show(ex.Message, LocalizationExtension.GetResource("Hardware"), MessageBoxButton.OK, MessageBoxImage.Error)
                                Catch ex As ValvivioConcurrencyException
                                    ' "Yes" refreshes the unit and retries, which re-evaluates the
                                    ' armed-partition check against the refreshed data.
                                    If MessageBox.Show(concurrencyExceptionMessage, concurrencyExceptionTitle, MessageBoxButton.YesNo, MessageBoxImage.Exclamation) = MessageBoxResult.No Then
                                        currentICU.Refresh(False)
                                    Else
                                        currentICU.Refresh(True)
                                        Return Save(tabName)
                                    End If
                                Catch ex As ItemAlreadyDeleted
                                    ' A deleted unit is refreshed and False is returned directly,
                                    ' bypassing r.
                                    msgTitle = LocalizationExtension.GetResource("ItemDeleted")
                                    msgText = LocalizationExtension.GetResource("DevicesDeleted")
                                    MessageBox.Show(msgText, msgTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                                    currentICU.Refresh(False)
                                    Return False
                                Catch ex As Exception
                                    ' Failures not matched by an earlier handler show the generic
                                    ' save error and are logged with their full text.
                                    MessageBox.Show(LocalizationExtension.GetResource("SaveError"), AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
                                    ErrorManagement.LogError(ex.ToString)
                                End Try
                            End If
                        End If
                    End If
            End Select

            ' Only paths that didn't return early reach this point. A concurrency retry instead
            ' returns the result of its own nested Save call.
            Return r

        End Using
    End Function

End Class
