' Click handlers for the hardware setup page's settings buttons, each working from the
' ACUViewModel bound to the clicked element. Every handler runs the same chain of guards. It reads
' the DataContext and returns when that is not an ACUViewModel. It then acts only when both ACU
' and Panel are set and the panel type is ACU3000, ACU4000 or ACU5000. Past the guards, one
' handler calls SyncClock on the panel, and the others hand one ACU model object to a matching
' Comms routine. The handlers share no state and can be clicked in any order.
Imports System.Windows
Imports System.Windows.Controls.Primitives
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.DataVisualization
Imports Telerik.Windows.Controls.Docking
Imports Valvivio.Enums

Partial Public Class HardwareSetup
    Inherits System.Windows.Controls.Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Asks the bound panel to synchronise its clock. As in every handler here, DirectCast throws
    ''' InvalidCastException for a sender that is not a FrameworkElement. A panel type other than
    ''' the three listed makes the click do nothing, without any message.
    ''' </summary>
    Private Sub SyncClockBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                viewmodel.Panel.SyncClock()
            End If
        End If
    End Sub

    Private Sub DoorSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' Only the door numbered 1 is passed to Comms. First throws
                ' InvalidOperationException when Doors has no door with Number 1, so an ACU
                ' without door 1 makes this click throw rather than return quietly.
                Comms.CreateSolusDoorPackage(viewmodel.ACU.Doors.First(Function(x) x.Number = 1))
            End If
        End If

    End Sub

    Private Sub InputSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' As with doors, only input 1 goes to Comms, and First throws when no input has
                ' Number 1.
                Comms.CreateSolusInputPackage(viewmodel.ACU.Inputs.First(Function(x) x.Number = 1))
            End If
        End If
    End Sub

    Private Sub OutputSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' Takes the single auxiliary output numbered 1, not the whole output list; First
                ' throws if that output is absent.
                Comms.CreateSolusOutputPackage(viewmodel.ACU.AuxiliaryOutputs.First(Function(x) x.Number = 1))
            End If
        End If
    End Sub

    Private Sub IOCBInputSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' The same single-item rule applies to the IOCB input list: the handler passes
                ' input 1, or throws InvalidOperationException when it is missing.
                Comms.CreateSolusIOCBInputPackage(viewmodel.ACU.IOCBInputs.First(Function(x) x.Number = 1))
            End If
        End If
    End Sub

    Private Sub IOCBOutputSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim viewmodel As ACUViewModel
        viewmodel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' Passes only the IOCB output numbered 1; a missing output 1 throws from First.
                Comms.CreateSolusIOCBOutputPackage(viewmodel.ACU.IOCBOutputs.First(Function(x) x.Number = 1))
            End If
        End If
    End Sub

    Private Sub PanelSettingsBtn_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        ' As in the other handlers, TryCast gives Nothing when the DataContext is not an
        ' ACUViewModel, for example the page's SiteViewModel before an ACU is chosen, so the
        ' handler returns.
        Dim viewmodel As ACUViewModel = TryCast(DirectCast(sender, FrameworkElement).DataContext, ACUViewModel)
        If viewmodel Is Nothing Then Return

        If viewmodel.ACU IsNot Nothing AndAlso viewmodel.Panel IsNot Nothing Then
            If viewmodel.Panel.PanelType = PanelType.ACU3000 OrElse viewmodel.Panel.PanelType = PanelType.ACU5000 OrElse viewmodel.Panel.PanelType = PanelType.ACU4000 Then
                ' Unlike the other settings handlers, this one passes the whole ACU rather than
                ' one numbered item, so no First lookup can throw here.
                Comms.CreateACUDefaultOutputsPackage(viewmodel.ACU)
            End If
        End If
    End Sub

    Private Sub ACUSetupTab_MouseRightButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)

    End Sub
End Class
