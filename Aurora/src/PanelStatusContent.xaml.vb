Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Threading
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.GridView

''' <summary>
''' Code-behind for a panel status view: a Telerik grid lists the panels of the selected site, and
''' context-menu commands act on the panel bound to the clicked element. While the grid is loaded
''' and automatic refresh is on, a 10-second timer reloads the site's panels and each panel's status
''' and packages. Role checks on the thread principal enable or disable commands, and destructive
''' actions ask for confirmation first. Failures appear in message boxes, and most non-permission
''' errors are also logged with full exception text. A 1-second timer refreshes jumper settings for
''' the panel whose settings submenu is open, and the disaster recovery path may first run a
''' database backup and wait on a status written by a separate timer thread.
''' </summary>
Public Class PanelStatusContent
    ''' <summary>
    ''' Shared instances let the markup and the handlers below refer to one command object each;
    ''' every Executed handler takes its target panel from the late-bound DataContext of
    ''' e.OriginalSource and does nothing when that is not a Panel.
    ''' </summary>
    Public Shared ClockSyncCommand As New RoutedCommand
    Public Shared DeletePendingPackagesCommand As New RoutedCommand
    Public Shared DRCommand As New RoutedCommand
    Public Shared ResetTransactionPointersCommand As New RoutedCommand
    Public Shared DeleteTransactionsFromPanelCommand As New RoutedCommand
    Public Shared UploadCommand As New RoutedCommand
	Public Shared ChangeStatusCommand As New RoutedCommand
    Private _refreshTimer As DispatcherTimer
    Private _refreshSettingsTimer As DispatcherTimer
    Private PopupOpen As Boolean = False

    ''' <summary>
    ''' Created on first access, which also hooks RefreshDevices to Tick, sets a 10-second interval
    ''' and starts it; a first access made only to call Stop therefore creates, starts and then
    ''' stops the timer.
    ''' </summary>
    Private ReadOnly Property RefreshTimer As DispatcherTimer
        Get
            If _refreshTimer Is Nothing Then
                _refreshTimer = New DispatcherTimer
                AddHandler _refreshTimer.Tick, AddressOf RefreshDevices
                _refreshTimer.Interval = New TimeSpan(0, 0, 10)
                _refreshTimer.Start()
            End If
            Return _refreshTimer
        End Get
    End Property

    ''' <summary>
    ''' Also created lazily, but not started here; only SettingsOption_SubmenuOpened starts it and
    ''' SettingsOption_SubmenuClosed stops it.
    ''' </summary>
    Private ReadOnly Property RefreshSettingsTimer As DispatcherTimer
        Get
            If _refreshSettingsTimer Is Nothing Then
                _refreshSettingsTimer = New DispatcherTimer
                AddHandler _refreshSettingsTimer.Tick, AddressOf AutoJumperRefresh
                _refreshSettingsTimer.Interval = New TimeSpan(0, 0, 1)
            End If
            Return _refreshSettingsTimer
        End Get
    End Property

    ''' <summary>
    ''' Reloads the site's panel list first, then each panel's status and packages, so panels added
    ''' since the last tick are included; with no selected site nothing is refreshed and the
    ''' timestamp is left as it was.
    ''' </summary>
    Private Sub RefreshDevices(sender As Object, e As EventArgs)
        Dim selectedSite As Site = TryCast(DataContext.SelectedSite, Site)
        If selectedSite IsNot Nothing Then
            selectedSite.Panels.Refresh(True, False)
            For Each sitePanel In selectedSite.Panels
                sitePanel.RefreshStatus()
                sitePanel.Packages.Refresh(True)
            Next
            ' The stamp uses month/day/year without leading zeros and a 12-hour clock with an
            ' AM/PM designator, and is written only after every panel was refreshed.
            TransactionRefreshDisplay.Text = GetResource("LastRefreshed") & Format(Now(), "M/d/yyyy h:mm:ss tt")
        End If
    End Sub
    ''' <summary>
    ''' A new data context only stamps the time; it does not trigger a refresh.
    ''' </summary>
    Private Sub PanelGridView_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles PanelGridView.DataContextChanged
        TransactionRefreshDisplay.Text = GetResource("LastRefreshed") & Format(Now(), "M/d/yyyy h:mm:ss tt")
    End Sub

    ''' <summary>
    ''' Refreshes once immediately so the grid is not stale for the first 10 seconds before periodic
    ''' ticks take over.
    ''' </summary>
    Private Sub PanelGridView_Loaded(sender As Object, e As RoutedEventArgs) Handles PanelGridView.Loaded
        RefreshDevices(sender, e)
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Walks up the visual tree from the hit element to the enclosing cell, focuses it, then walks
    ''' on to its row and selects the row's item, so a context menu acts on the row under the
    ''' pointer rather than on the earlier selection; right-clicks outside any cell leave the
    ''' selection unchanged.
    ''' </summary>
    Private Sub PanelGridView_MouseRightButtonUp(sender As Object, e As MouseButtonEventArgs) Handles PanelGridView.MouseRightButtonUp
        Dim originalSource As DependencyObject = e.OriginalSource
        While originalSource IsNot Nothing AndAlso TypeOf originalSource IsNot GridViewCell
            originalSource = VisualTreeHelper.GetParent(originalSource)
        End While
        If originalSource IsNot Nothing Then
            If TypeOf originalSource Is GridViewCell Then
                Dim cell = TryCast(originalSource, GridViewCell)
                cell.Focus()
                While originalSource IsNot Nothing AndAlso TypeOf originalSource IsNot GridViewRow
                    originalSource = VisualTreeHelper.GetParent(originalSource)
                End While
                Dim row = TryCast(originalSource, GridViewRow)
                PanelGridView.SelectedItem = row.DataContext
            End If
        End If
    End Sub

    ''' <summary>
    ''' Stops the periodic refresh so ticks do not keep querying panels for a grid that is no longer
    ''' shown.
    ''' </summary>
    Private Sub PanelGridView_Unloaded(sender As Object, e As RoutedEventArgs) Handles PanelGridView.Unloaded
        RefreshTimer.Stop()
    End Sub

	''' <summary>
	''' Enables a command only when the thread principal is in the Master or Administrator role; any
	''' other principal sees it disabled.
	''' </summary>
	Private Sub IsMasterAdminCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		If Threading.Thread.CurrentPrincipal.IsInRole("Master") OrElse Threading.Thread.CurrentPrincipal.IsInRole("Administrator") Then
			e.CanExecute = True
		Else
			e.CanExecute = False
		End If
	End Sub

	''' <summary>
	''' Narrower than the check above: only the Master role enables the command.
	''' </summary>
	Private Sub IsMasterCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		If Threading.Thread.CurrentPrincipal.IsInRole("Master") Then
			e.CanExecute = True
		Else
			e.CanExecute = False
		End If
	End Sub

	''' <summary>
	''' A SecurityException is reported as missing permission; any other exception is shown as the
	''' panel lacking clock sync capability and is not logged.
	''' </summary>
	Private Sub ClockSyncCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Try
			Dim p = TryCast(e.OriginalSource.DataContext, Panel)
			If p IsNot Nothing Then
				p.SyncClock()
			End If
		Catch ex As Security.SecurityException
			MessageBox.Show(String.Format(GetResource("NoPermission"), GetResource("SyncClock")), GetResource("SyncClock"), MessageBoxButton.OK, MessageBoxImage.Error) 'There is no permission to clock sync
		Catch ex As Exception
			MessageBox.Show(GetResource("CannotSyncClock"), GetResource("SyncClock"), MessageBoxButton.OK, MessageBoxImage.Error) 'This panel does not have syncing clock capability.
		End Try
	End Sub

	''' <summary>
	''' Confirmation and error handling are left to DeletePanelPackage.
	''' </summary>
	Private Sub DeletePendingPackagesCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		If p IsNot Nothing Then
			DeletePanelPackage(p)
		End If
	End Sub

	''' <summary>
	''' The whole dialog sequence, optional backup and recovery run in DR.
	''' </summary>
	Private Sub DRCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		If p IsNot Nothing Then
			DR(p)
		End If
	End Sub

	''' <summary>
	''' Runs without confirmation, and its messages reuse the disaster recovery resources.
	''' </summary>
	Private Sub ResetTransactionPointersCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		If p IsNot Nothing Then
			Try
				p.ResetTransactionPointer()
			Catch ex As Security.SecurityException
				MessageBox.Show(String.Format(GetResource("NoPermission"), GetResource("DisasterRecovery")), GetResource("DisasterRecovery"), MessageBoxButton.OK, MessageBoxImage.Error) 'There is no permission to start disaster recovery
			Catch ex As Exception
				Dim err As String = String.Format(GetResource("DisasterRecoveryFailed"), p.Name)
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Disaster Recovery Error", Environment.NewLine, ex.ToString, ex.StackTrace))
				MessageBox.Show(err, GetResource("DisasterRecovery"), MessageBoxButton.OK, MessageBoxImage.Error) 'Disaster recovery failed for panel {0}. Please try again.
			End Try
		End If
	End Sub

	Private Sub DeleteTransactionsFromPanelCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		If p IsNot Nothing Then
			' Only these three panel types are handled; for any other type the command silently
			' does nothing.
			If p.PanelType = PanelType.ACU OrElse p.PanelType = PanelType.ECU OrElse p.PanelType = PanelType.LCU Then
				Try
					p.DeleteTransactionsFromPanel()
				Catch ex As Security.SecurityException
					MessageBox.Show(String.Format(GetResource("NoPermission"), GetResource("DeleteTransactionsFromPanel")), GetResource("DeleteTransactionsFromPanel"), MessageBoxButton.OK, MessageBoxImage.Error)
				Catch ex As Exception
					Dim err As String = String.Format(GetResource("DeleteTransactionsFromPanel"), p.Name)
					ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Transactions From Panel Error", Environment.NewLine, ex.ToString, ex.StackTrace))
					MessageBox.Show(err, GetResource("DeleteTransactionsFromPanel"), MessageBoxButton.OK, MessageBoxImage.Error) 'Failed to delete transactions from panel {0}. Please try again.
				End Try
			End If
		End If
	End Sub

	Private Sub UploadCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		' The command parameter is converted to the upload type, and IsDefined rejects numeric
		' values outside the enum before any dialog appears.
		Dim u As Enums.UploadType = e.Parameter
		If p IsNot Nothing AndAlso [Enum].IsDefined(GetType(Enums.UploadType), u) Then
			PanelUpload(p, u)
		End If
	End Sub

	''' <summary>
	''' Only a Yes answer proceeds; No and Cancel both leave the panel untouched.
	''' </summary>
	Private Sub PanelUpload(P As Panel, UploadType As Enums.UploadType)
		Dim C As String = GetEnumResource(UploadType)
		Dim M As String = String.Format(GetResource("UploadMsg"), GetEnumResource(UploadType))
		'Upload message
		If MessageBox.Show(M, C, MessageBoxButton.YesNoCancel,
                                       MessageBoxImage.Warning) = MessageBoxResult.Yes Then
			Try
				P.PanelUpload(UploadType)
			Catch ex As Security.SecurityException
				MessageBox.Show(String.Format(GetResource("NoPermission"), C), C, MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As InvalidOperationException
                ' The exception message is shown verbatim under a fixed English caption, and this
                ' case is not logged.
                MessageBox.Show(ex.Message, "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Catch ex As Exception
				Dim err As String = String.Format(GetResource("UploadFailed"), GetEnumResource(UploadType), P.Name)
				' The log entry is the title, a newline, the exception text, a newline and the
				' stack trace, e.g. "Upload Error", then ex.ToString, then ex.StackTrace on
				' separate lines.
				ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Upload Error", Environment.NewLine, ex.ToString, ex.StackTrace))
				MessageBox.Show(err, C, MessageBoxButton.OK, MessageBoxImage.Error)
			End Try
		End If
	End Sub

	''' <summary>
	''' The confirmation is shown before the null check, so a null panel still prompts but then does
	''' nothing.
	''' </summary>
	Private Sub DeletePanelPackage(P As Panel)
		Dim C As String = GetResource("DeleteServerPackagesTitle")
		Dim M As String = GetResource("DeleteServerPackagesMsg")
		If MessageBox.Show(M, C, MessageBoxButton.YesNoCancel,
					   MessageBoxImage.Warning) = MessageBoxResult.Yes Then
			If P IsNot Nothing Then
				Try
					P.DeletePanelServerPackages()
				Catch ex As Security.SecurityException
					MessageBox.Show(String.Format(GetResource("NoPermission"), C), C, MessageBoxButton.OK, MessageBoxImage.Error)
				Catch ex As Exception
					Dim err As String = String.Format(GetResource("DeleteServerPackagesFailed"), P.Name)
					ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Delete Server Packages Error", Environment.NewLine, ex.ToString, ex.StackTrace))
					MessageBox.Show(err, C, MessageBoxButton.OK, MessageBoxImage.Error)
				End Try
			End If
		End If
	End Sub

	''' <summary>
	''' Order: confirm recovery, offer a database backup (default Yes), ask separately whether
	''' credentials and schedules are recovered, delete the panel's server packages, then start
	''' recovery with the chosen flags. Declining the backup goes straight to the flag questions,
	''' while a database exception during the backup stage ends the whole recovery.
	''' </summary>
	Private Sub DR(P As Panel)
		Dim C As String = GetResource("DisasterRecovery")
		Dim M As String = GetResource("DisasterRecoveryQuestion")
		If MessageBox.Show(M, C, MessageBoxButton.YesNoCancel,
					   MessageBoxImage.Warning) = MessageBoxResult.Yes Then
			Try
				Dim bkupMsg As String = GetResource("BackupBeforeDR")
				Dim result As MessageBoxResult = MessageBox.Show(bkupMsg, C, MessageBoxButton.YesNo,
							   MessageBoxImage.Question, MessageBoxResult.Yes)
				'back up database first to make sure database is current
				Select Case result
					Case MessageBoxResult.No
					Case MessageBoxResult.Yes
						' These returns abort the recovery itself, not only the backup; any other
						' agent status falls through to the backup.
						Select Case Agent.IsAgentRunning()
							Case ReturnStatus.AgentNotRunning
								HelperFunctions.DisplayErrorMessage(GetResource("AgentNotRunningMessage"), C)
								Return
							Case ReturnStatus.NoDatabaseConnection
								HelperFunctions.DisplayErrorMessage(GetResource("DatabaseDisconnected"), C)
								Return
						End Select
						Using New WaitCursor()
							' Reset before requesting the backup so a finished status left by an
							' earlier run cannot end the wait at once.
							BackupStatus = 0
							Agent.SetManualBackupToRun()
							' A System.Timers.Timer raises Elapsed on a pool thread, which lets
							' dbTimer_Elapsed update the status while this UI thread is busy in
							' the loop below.
							Dim dt As New Timers.Timer
							AddHandler dt.Elapsed, AddressOf dbTimer_Elapsed
							dt.Interval = 10000
							dt.Start()
							Try
								' Spins on the UI thread until the status reaches 2 or more;
								' because the first poll fires about 10 seconds after start, the
								' wait lasts at least that long and the window does not repaint
								' meanwhile.
								While Threading.Volatile.Read(BackupStatus) < 2

								End While
								dt.Stop()
								' Exactly 2 is reported as success; 3, written when the status
								' cannot be read, or any higher value is reported as failure.
								If (BackupStatus = 2) Then
									HelperFunctions.DisplayInfoMessage(Utils.GetResource("DatabaseBackupCompleted"), C) 'Database backup completed
								Else
									HelperFunctions.DisplayInfoMessage(Utils.GetResource("DatabaseBackupFailed"), C) 'Error during database backup
								End If
							Catch ex As Exception
								HelperFunctions.DisplayExceptionMessageLogError("Manual Database Backup", Utils.GetResource("DatabaseBackupFailed"), C, ex) 'Error during database backup
							Finally
								RemoveHandler dt.Elapsed, AddressOf dbTimer_Elapsed
							End Try
						End Using
				End Select
			Catch dba As ValvivioDatabaseException
				HelperFunctions.DisplayErrorMessage(dba.Message, C)
				Return
			End Try

            ' Each flag starts cleared and is toggled at most once, so XOR here acts as setting
            ' the bit: answering Yes to both gives DRCredentials Xor DRSchedules, and No to both
            ' gives 0.
            Dim DRFlags As Byte = 0

            If MessageBox.Show(GetResource("RecoverCredentials"), C, MessageBoxButton.YesNo, MessageBoxImage.Warning) =
                MessageBoxResult.Yes Then DRFlags = DRFlags Xor Enums.DRFlags.DRCredentials

            If MessageBox.Show(GetResource("RecoverSchedules"), C, MessageBoxButton.YesNo, MessageBoxImage.Warning) =
    MessageBoxResult.Yes Then DRFlags = DRFlags Xor Enums.DRFlags.DRSchedules

            If P IsNot Nothing Then
                Try
                    ' Server packages are deleted before recovery; if deletion throws, recovery is
                    ' skipped and the error is reported as a disaster recovery failure.
                    P.DeletePanelServerPackages()
                    P.DisasterRecovery(DRFlags)
                Catch ex As Security.SecurityException
                    MessageBox.Show(String.Format(GetResource("NoPermission"), C), C, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    Dim err As String = String.Format(GetResource("DisasterRecoveryFailed"), P.Name)
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Disaster Recovery Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(err, C, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
        End If
	End Sub

    ''' <summary>
    ''' Written by the timer thread and read by the UI thread's wait loop, which is why both the
    ''' loop and dbTimer_Elapsed go through Volatile.
    ''' </summary>
    Private BackupStatus As Integer = 0
    ''' <summary>
    ''' Runs on a pool thread at each 10-second tick and publishes the agent's current manual backup
    ''' status for DR's wait loop.
    ''' </summary>
    Public Sub dbTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs)
        Try
            Threading.Volatile.Write(BackupStatus, Agent.ManualBackupStatus())
        Catch ex As Exception
            ' A status that cannot be read counts as a failed backup, so the wait loop ends.
            Threading.Volatile.Write(BackupStatus, 3)
        End Try
    End Sub

    ''' <summary>
    ''' Checking resumes periodic refresh; the getter creates and starts the timer if needed.
    ''' </summary>
    Private Sub Auto_Checked(sender As Object, e As RoutedEventArgs) Handles Auto.Checked
        RefreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Unchecking stops the timer and refreshes once so the shown data is current when automatic
    ''' updates pause.
    ''' </summary>
    Private Sub Auto_Unchecked(sender As Object, e As RoutedEventArgs) Handles Auto.Unchecked
        RefreshTimer.Stop()
        RefreshDevices(sender, e)
    End Sub

    Private Sub PanelStatusRefresh_Click(sender As Object, e As RoutedEventArgs) Handles PanelStatusRefresh.Click
        RefreshDevices(sender, e)
    End Sub

    ''' <summary>
    ''' Asks the sender's panel to retrieve jumper settings; ICU panels are skipped, as is a sender
    ''' whose DataContext is Nothing.
    ''' </summary>
    Private Sub GetJumpers(sender As Object, e As RoutedEventArgs)
        Dim P As Panel = sender.DataContext
        If P IsNot Nothing Then
            If TypeOf P Is ICU Then
                'do nothing
            Else
                P.RetrieveJumpersJumperSettings()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set only while a settings submenu is open, and read every second by AutoJumperRefresh;
    ''' Nothing makes each tick a no-op.
    ''' </summary>
    Private CurrentJumperSettingsPanel As Panel

    Private Sub AutoJumperRefresh(sender As Object, e As EventArgs)
        If CurrentJumperSettingsPanel IsNot Nothing Then
            If TypeOf CurrentJumperSettingsPanel Is ICU Then
                'do nothing
            Else
                CurrentJumperSettingsPanel.RefreshJumperSettings()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Records the panel, refreshes its jumper settings at once, then starts the 1-second timer so
    ''' the open submenu keeps updating; ICU panels neither set the field nor start the timer.
    ''' </summary>
    Private Sub SettingsOption_SubmenuOpened(sender As Object, e As RoutedEventArgs)
        Dim P As Panel = sender.DataContext
        If P IsNot Nothing Then
            If TypeOf P Is ICU Then
                'do nothing
            Else
                CurrentJumperSettingsPanel = sender.DataContext
                P.RefreshJumperSettings()
                RefreshSettingsTimer.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clearing the field before stopping means a tick that is already queued finds no panel and
    ''' does nothing.
    ''' </summary>
    Private Sub SettingsOption_SubmenuClosed(sender As Object, e As RoutedEventArgs)
        CurrentJumperSettingsPanel = Nothing
        RefreshSettingsTimer.Stop()
    End Sub

	''' <summary>
	''' Acts only when a site is selected and the WatchDog program setting read through GetSetting
	''' equals "1", the same test that makes the button visible in the constructor.
	''' </summary>
	Private Sub FullUploadAll_Click(sender As Object, e As RoutedEventArgs)
		Dim selectedSite As Site = TryCast(DataContext.SelectedSite, Site)
		If selectedSite IsNot Nothing AndAlso GetSetting("Valvivio Aurora", "WatchDog", "WatchDog", "") = "1" Then
			Const UploadType As Enums.UploadType = Enums.UploadType.FullUpload
            Dim C As String = GetEnumResource(UploadType)
            Dim M As String = String.Format(GetResource("UploadMsg"), GetEnumResource(UploadType))
            'Upload message
            If MessageBox.Show(M, C, MessageBoxButton.YesNoCancel,
                                           MessageBoxImage.Warning) = MessageBoxResult.Yes Then
                Try
                    ' Panels are uploaded one after another; the first exception ends the loop, so
                    ' later ACU and ECU panels are not uploaded while earlier ones stay uploaded.
                    For Each sitePanel In selectedSite.Panels.Where(Function(x) TypeOf x Is ACU OrElse TypeOf x Is ECU)
                        sitePanel.PanelUpload(Enums.UploadType.FullUpload)
                    Next
                Catch ex As Security.SecurityException
                    MessageBox.Show(String.Format(GetResource("NoPermission"), C), C, MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As InvalidOperationException
                    MessageBox.Show(ex.Message, "Upload Error", MessageBoxButton.OK, MessageBoxImage.Error)
                Catch ex As Exception
                    ' Unlike the single-panel message, this one names no panel, since the failing
                    ' panel is not tracked.
                    M = String.Format(GetResource("UploadFailed"), GetEnumResource(Enums.UploadType.FullUpload)) 'Failed to perform {0}.
                    ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Upload Error", Environment.NewLine, ex.ToString, ex.StackTrace))
                    MessageBox.Show(M, C, MessageBoxButton.OK, MessageBoxImage.Error)
                End Try
            End If
		End If
	End Sub

	''' <summary>
	''' The full-upload button becomes visible only when the WatchDog setting equals "1"; otherwise
	''' it keeps the visibility the markup gives it.
	''' </summary>
	Public Sub New()
		InitializeComponent()
		If GetSetting("Valvivio Aurora", "WatchDog", "WatchDog", "") = "1" Then
			FullUploadAll.Visibility = Visibility.Visible
		End If
	End Sub

	''' <summary>
	''' Disposes the view model when the control is unloaded; any other kind of DataContext is left
	''' alone.
	''' </summary>
	Private Sub PanelStatusContent_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
		Dim vm = TryCast(DataContext, PanelStatusViewModel)
		If vm IsNot Nothing Then
			vm.Dispose()
		End If
	End Sub

	''' <summary>
	''' Applies the status directly with no confirmation; a SecurityException only shows a message,
	''' and any other exception is logged as well.
	''' </summary>
	Private Sub ChangeStatus(p As Panel, status As Enums.PanelStatus)
		Dim t As String = GetResource("ChangeStatus") 'Change Status
		Dim M As String = String.Empty
		Try
			p.ChangeStatusDirect(status)
		Catch ex As Security.SecurityException
			M = String.Format(GetResource("NoPermission"), t)
			MessageBox.Show(M, t, MessageBoxButton.OK, MessageBoxImage.Error)
		Catch ex As Exception
			M = String.Format(GetResource("FailedToChangeStatus"), p.Name) 'Cannot change status
			ErrorManagement.LogError(String.Format("{0}{1}{2}{1}{3}", "Change Status From Widget Error", Environment.NewLine, ex.ToString, ex.StackTrace))
			MessageBox.Show(M, t, MessageBoxButton.OK, MessageBoxImage.Error)
		End Try
	End Sub

	Private Sub ChangeStatusCommand_Executed(sender As Object, e As ExecutedRoutedEventArgs)
		Dim p = TryCast(e.OriginalSource.DataContext, Panel)
		' Only a parameter that is a defined panel status passes; DirectCast then unboxes it
		' without conversion.
		If p IsNot Nothing AndAlso [Enum].IsDefined(GetType(Enums.PanelStatus), e.Parameter) Then
			ChangeStatus(p, DirectCast(e.Parameter, Enums.PanelStatus))
		End If
	End Sub

	''' <summary>
	''' Enables a command only for principals in the Edit-Hardware role.
	''' </summary>
	Private Sub IsEditHardwareCommand_CanExecute(sender As Object, e As CanExecuteRoutedEventArgs)
		If Threading.Thread.CurrentPrincipal.IsInRole("Edit-Hardware") Then
			e.CanExecute = True
		Else
			e.CanExecute = False
		End If
	End Sub

End Class
