Imports System.Windows.Input

Namespace Controls

    ''' <summary>
    ''' The commands of the device-status tiles' menus (toggle, pulse, timed unlock, revert). The
    ''' tiles do the work in the menu items' Click handlers; the commands are always executable there,
    ''' so the items stay enabled.
    ''' </summary>
    Public NotInheritable Class CustomCommands

        Public Shared ReadOnly ToggleDeviceStatus As New RoutedUICommand("ToggleDeviceStatus", "ToggleDeviceStatus", GetType(CustomCommands))
        Public Shared ReadOnly Pulse As New RoutedUICommand("Pulse", "Pulse", GetType(CustomCommands))
        Public Shared ReadOnly TimedUnlock As New RoutedUICommand("TimedUnlock", "TimedUnlock", GetType(CustomCommands))
        Public Shared ReadOnly RevertDeviceStatus As New RoutedUICommand("RevertDeviceStatus", "RevertDeviceStatus", GetType(CustomCommands))

        Shared Sub New()
            For Each command As RoutedUICommand In {ToggleDeviceStatus, Pulse, TimedUnlock, RevertDeviceStatus}
                CommandManager.RegisterClassCommandBinding(GetType(ContextMenu), New CommandBinding(command, Sub(sender, e) e.Handled = True, Sub(sender, e) e.CanExecute = True))
            Next
        End Sub

        Private Sub New()
        End Sub

    End Class

End Namespace
