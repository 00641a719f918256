' Code-behind for a WPF view of the outputs on a selected panel. It lets a user arm, disarm, pulse
' or revert each output, and switch all of a panel's outputs on or off. Per-output actions arrive
' as four shared routed commands. Their CanExecute handlers gate them by the current principal's
' roles and the output's ArmedStatus. Their Executed handlers forward to helpers that catch
' SecurityException apart from other errors. A one-second DispatcherTimer polls each output's
' status while text mode is checked, and unloading stops it and disposes the view model.
Imports System.Threading
Imports System.Windows
Imports System.Windows.Threading
Imports Valvivio.ResourceTools.LocalizationExtension

Public Class IOCBOutputStatusContent

#Region " Declarations "

   ''' <summary>
   ''' Backing field for RefreshTimer; it stays Nothing until the property is first read.
   ''' </summary>
   Private _refreshTimer As DispatcherTimer

   ' Commands
   Public Shared ArmCommand As New System.Windows.Input.RoutedCommand
   Public Shared DisarmCommand As New System.Windows.Input.RoutedCommand
   Public Shared PulseCommand As New System.Windows.Input.RoutedCommand
   Public Shared RevertCommand As New System.Windows.Input.RoutedCommand

#End Region

#Region " Properties "

   ''' <summary>
   ''' Builds the timer on first read with a one-second interval, Tick routed to
   ''' RefreshDeviceStatus, and starts it at once. Any first read therefore starts polling, so
   ''' callers that want it stopped call Stop after reading it. Calling Start on a timer that is
   ''' already running changes nothing.
   ''' </summary>
   Private ReadOnly Property RefreshTimer() As DispatcherTimer
      Get
         If _refreshTimer Is Nothing Then
            _refreshTimer = New DispatcherTimer
            ' The handler is attached once only, because this block runs only while the field is
            ' Nothing.
            AddHandler _refreshTimer.Tick, AddressOf RefreshDeviceStatus
            _refreshTimer.Interval = New TimeSpan(0, 0, 1)
            _refreshTimer.Start()
         End If
         Return _refreshTimer
      End Get
   End Property

#End Region

#Region " Methods "

   ''' <summary>
   ''' Runs on the dispatcher thread at each tick. It does nothing when the DataContext is not an
   ''' IOCBOutputStatusViewModel or no panel is selected. Otherwise it asks each IOCB output of the
   ''' selected panel to refresh its status. SelectedPanel must be an ACU, because CType throws for
   ''' any other type.
   ''' </summary>
   Private Sub RefreshDeviceStatus(ByVal sender As Object, ByVal e As EventArgs)
      Dim viewModel As IOCBOutputStatusViewModel = TryCast(DataContext, IOCBOutputStatusViewModel)
      If viewModel IsNot Nothing AndAlso viewModel.SelectedPanel IsNot Nothing Then
         For Each iocb As IOCB In CType(viewModel.SelectedPanel, ACU).IOCBOutputs
            iocb.RefreshStatus()
         Next
      End If
   End Sub

#End Region

#Region " Event Handlers "

#Region " Button Handlers "

#Region " All On "

   ''' <summary>
   ''' Switches every output of the panel bound to the button on. A SecurityException shows the
   ''' NoPermission text with the ToggleAllOn title filled into its placeholder. Any other failure
   ''' shows the general Toggle text.
   ''' </summary>
   Private Sub AllOn_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllOn.Click
      Try
         ' sender is typed Object, so datacontext is found by late binding at run time.
         Dim panel As ACU = CType(sender.datacontext, ACU)
         panel.IOCBToggleAll(True, True)
      Catch secEx As System.Security.SecurityException
         Dim title As String = CStr(GetResource("ToggleAllOn", Nothing))
         Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
         MessageBox.Show( _
            message, _
            title, _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)


      Catch ex As Exception
         MessageBox.Show( _
            CStr(GetResource("Toggle", Nothing)), _
            CStr(GetResource("ToggleAllOn", Nothing)), _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      End Try
   End Sub

#End Region

#Region " All Off "

   ''' <summary>
   ''' Mirrors AllOn_Click but passes False as the second argument so the outputs are switched off,
   ''' and uses ToggleAllOff as the title.
   ''' </summary>
   Private Sub AllOff_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles AllOff.Click
      Try
         Dim panel As ACU = CType(sender.datacontext, ACU)
         panel.IOCBToggleAll(True, False)
      Catch secEx As System.Security.SecurityException
         Dim title As String = CStr(GetResource("ToggleAllOff", Nothing))
         Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
         MessageBox.Show( _
            message, _
            title, _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)


      Catch ex As Exception
         MessageBox.Show( _
            CStr(GetResource("Toggle", Nothing)), _
            CStr(GetResource("ToggleAllOff", Nothing)), _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      End Try
   End Sub

#End Region

   ''' <summary>
   ''' Shared by the Arm and Disarm commands. The device is the DataContext of the element that
   ''' raised the command, converted implicitly. For a SecurityException the title has the form
   ''' "{ToggleDevice} - {exception message}", and that title is also placed into the NoPermission
   ''' text.
   ''' </summary>
   Private Sub ToggleDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
      Try
         Dim dev As TogglableDevice = e.OriginalSource.DataContext
         dev.ToggleArmedStatus()
      Catch sec As System.Security.SecurityException
         Dim title As String = String.Format("{0} - {1}", GetResource("ToggleDevice", Nothing), sec.Message)
         Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
         MessageBox.Show( _
            message, _
            title, _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      Catch ex As Exception
         MessageBox.Show( _
            CStr(GetResource("CannotToggle", Nothing)), _
            CStr(GetResource("ToggleDevice", Nothing)), _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      End Try
   End Sub

   ''' <summary>
   ''' Pulses the IOCB bound to the element that raised the command. Errors are reported as in
   ''' ToggleDevice, but with the Pulse title and without the exception text.
   ''' </summary>
   Private Sub PulseDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
      Try
         Dim iocb As IOCB = e.OriginalSource.DataContext
         iocb.Pulse()
      Catch secEx As System.Security.SecurityException
         Dim title As String = CStr(GetResource("Pulse", Nothing))
         Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
         MessageBox.Show( _
            message, _
            title, _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)


      Catch ex As Exception
         MessageBox.Show( _
            CStr(GetResource("CannotPulse", Nothing)), _
            CStr(GetResource("Pulse", Nothing)), _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      End Try
   End Sub

   ''' <summary>
   ''' Returns the device to the armed state its time zone assigns. Both error dialogs use the
   ''' Toggle resource as their title.
   ''' </summary>
   Private Sub RevertDevice(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
      Try
         Dim dev As TogglableDevice = e.OriginalSource.DataContext
         dev.RevertToTimeZoneAssignedStatus()
      Catch secEx As System.Security.SecurityException
         Dim title As String = CStr(GetResource("Toggle", Nothing))
         Dim message As String = String.Format(GetResource("NoPermission", Nothing), title)
         MessageBox.Show( _
            message, _
            title, _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)


      Catch ex As Exception
         MessageBox.Show( _
            CStr(GetResource("CannotRevert", Nothing)), _
            CStr(GetResource("Toggle", Nothing)), _
            MessageBoxButton.OK, _
            MessageBoxImage.Error)
      End Try
   End Sub

   Private Sub ArmCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      ' Arm and Disarm both call ToggleDevice, which flips the current armed state. Neither
      ' command sets a fixed state, so each is allowed only from the state it leaves.
      ToggleDevice(sender, e)
   End Sub

   Private Sub ArmCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
      ' Arm is allowed only for principals in the "CanArm" role. It is also disabled while the
      ' output's armed status is Undefined or Armed.
      If Thread.CurrentPrincipal.IsInRole("CanArm") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
         e.CanExecute = True
      Else
         e.CanExecute = False
      End If
   End Sub

   Private Sub DisarmCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      ToggleDevice(sender, e)
   End Sub

   ''' <summary>
   ''' Enabled only for CanDisarm principals and only while the output is Armed, the one state that
   ''' the toggle moves to disarmed.
   ''' </summary>
   Private Sub DisarmCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
      If Thread.CurrentPrincipal.IsInRole("CanDisarm") AndAlso Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Armed) Then
         e.CanExecute = True
      Else
         e.CanExecute = False
      End If
   End Sub

   Private Sub PulseCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      PulseDevice(sender, e)
   End Sub

   Private Sub PulseCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
      ' Needs the CanPulse role, a bound DataContext, a true CanManuallyPulse read by late
      ' binding, and a known armed status. AndAlso stops at the first test that fails, so the
      ' Nothing check runs before any member of the DataContext is read.
      If Thread.CurrentPrincipal.IsInRole("CanPulse") AndAlso e.OriginalSource.DataContext IsNot Nothing AndAlso CBool(e.OriginalSource.DataContext.CanManuallyPulse) AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) Then
         e.CanExecute = True
      Else
         e.CanExecute = False
      End If
   End Sub

   Private Sub RevertCommand_Executed(ByVal sender As System.Object, ByVal e As System.Windows.Input.ExecutedRoutedEventArgs)
      RevertDevice(sender, e)
   End Sub

   Private Sub RevertCommand_CanExecute(ByVal sender As System.Object, ByVal e As System.Windows.Input.CanExecuteRoutedEventArgs)
      ' Reverting is offered for every known status, armed or not, to principals in
      ' CanRevertToSchedule.
      If Thread.CurrentPrincipal.IsInRole("CanRevertToSchedule") AndAlso Not Object.Equals(CType(e.OriginalSource.DataContext, TogglableDevice).ArmedStatus, Enums.ArmedStatus.Unknown) Then
         e.CanExecute = True
      Else
         e.CanExecute = False
      End If
   End Sub

#End Region

   Private Sub TextMode_Unchecked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      ' Unchecking text mode stops status polling until it is checked again.
      RefreshTimer.Stop()
   End Sub

   Private Sub TextMode_Checked(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
      ' Checking text mode resumes polling; on first use the property read has already created and
      ' started the timer.
      RefreshTimer.Start()
   End Sub

   ''' <summary>
   ''' Stops polling before disposing the view model, so no later tick reaches a disposed model. If
   ''' the timer was never created, reading RefreshTimer here creates and starts it, and Stop
   ''' follows straight after.
   ''' </summary>
   Private Sub IOCBOutputStatusContent_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Unloaded
      RefreshTimer.Stop()
      Dim viewModel As IOCBOutputStatusViewModel = TryCast(DataContext, IOCBOutputStatusViewModel)
      If viewModel IsNot Nothing Then
         viewModel.Dispose()
      End If
   End Sub

#End Region

End Class
