' Wraps a device status view so that a left double-click, a toggle command or a revert command
' acts on the bound device, and any failure is reported in a message box. A left single click only
' starts a 400 ms one-shot timer, which SingleClick disposes when it runs out. A second click of
' the same gesture stops that timer before toggling. Security errors show a permission message;
' all other errors are logged and shown as a general error.
Imports System.Timers
Imports System.Windows
Imports System.Windows.Input
Imports Valvivio.ResourceTools
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Data.PropertyGrid
Imports Telerik.Windows.Data

Public MustInherit Class AuroraTogglableDeviceStatus

    Inherits AuroraDeviceStatus

#Region "Methods"

    ''' <summary>
    ''' Runs when the one-shot timer expires with no second click and only releases the timer. The
    ''' Elapsed event of System.Timers.Timer fires on a thread-pool thread when no
    ''' SynchronizingObject is set.
    ''' </summary>
    Protected Sub SingleClick() Handles clickTimer.Elapsed

        clickTimer.Stop()
        clickTimer.Close()
        clickTimer.Dispose()
    End Sub
    ''' <summary>
    ''' Handles Mouse Click
    ''' </summary>
    Protected Sub RootElement_PreviewMouseDown(sender As Object, e As MouseButtonEventArgs)

        ' WPF raises PreviewMouseDown once per press, with ClickCount 1 and then 2 for a
        ' double-click. Counts of 3 or more match no case and do nothing.
        Select Case e.ClickCount
            Case 1 'Single Click
                ' Right-button presses are ignored in both cases.
                If e.ChangedButton = MouseButton.Right Then
                    Exit Sub
                Else
                    ' Setting AutoReset to False makes the timer fire Elapsed only once, 400 ms
                    ' after this press.
                    clickTimer = New Timer(400)
                    clickTimer.BeginInit()
                    clickTimer.AutoReset = False
                    clickTimer.Enabled = True
                    clickTimer.EndInit()
                End If

            Case 2 'Double Click
                If e.ChangedButton = MouseButton.Right Then
                    Exit Sub

                Else
                    ' Cancels the timer started by the first click of the pair, so SingleClick
                    ' does not run for this gesture.
                    clickTimer.Stop()
                    clickTimer.Close()
                    clickTimer.Dispose()

                    Try
                        ' The DataContext must be a TogglableDevice; any other value makes CType
                        ' throw, and that error is caught by the general handler below.
                        CType(Me.DataContext, TogglableDevice).ToggleArmedStatus()

                    Catch ex As Security.SecurityException
                        Dim errorMessage As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
                        ' The formatted permission text becomes the message box body, and the
                        ' toggle label with the exception message becomes its title.
                        Dim caption As String = String.Format(GetResource("NoPermission", Nothing), errorMessage)
                        MessageBox.Show(caption, errorMessage, MessageBoxButton.OK, MessageBoxImage.Error)
                    Catch ex As Exception
                        Dim errorMessage As String = GetResource("ToggleDeviceError", Nothing)
                        ' The full exception text is logged, but the user sees only the localized
                        ' message.
                        ErrorManagement.LogError($"Toggle Device Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
                        MessageBox.Show(errorMessage, GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try
                End If
        End Select


    End Sub

    ''' <summary>
    ''' Command handler that returns the bound device to the status assigned by its time zone. It
    ''' reports errors in the same way as a toggle, under the ToggleDevice title.
    ''' </summary>
    Protected Sub RevertDeviceStatus(sender As Object, e As RoutedEventArgs)

        Try
            CType(DataContext, TogglableDevice).RevertToTimeZoneAssignedStatus()

        Catch ex As Security.SecurityException
            Dim errorMessage As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim caption As String = String.Format(GetResource("NoPermission", Nothing), errorMessage)
            MessageBox.Show(caption, errorMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim errorMessage As String = GetResource("RevertTimeZoneError", Nothing)
            ErrorManagement.LogError($"Revert Time Zone Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(errorMessage, GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Toggles the bound device directly, with no double-click timing, and handles errors in the
    ''' same way as the double-click path.
    ''' </summary>
    Protected Sub ToggleDevice(sender As Object, e As RoutedEventArgs)

        Try
            CType(DataContext, TogglableDevice).ToggleArmedStatus()

        Catch ex As Security.SecurityException
            Dim errorMessage As String = $"{GetResource("ToggleDevice", Nothing)} - {ex.Message}"
            Dim caption As String = String.Format(GetResource("NoPermission", Nothing), errorMessage)
            MessageBox.Show(caption, errorMessage, MessageBoxButton.OK, MessageBoxImage.Error)

        Catch ex As Exception
            Dim errorMessage As String = GetResource("ToggleDeviceError", Nothing)
            ErrorManagement.LogError($"Toggle Device Error{Environment.NewLine}{ex.ToString()}{Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(errorMessage, GetResource("ToggleDevice", Nothing), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

#End Region ' Methods

End Class
