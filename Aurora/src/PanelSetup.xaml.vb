' Code-behind for a WPF setup view that adapts to whatever sits in its DataContext: a Panel
' subclass or an ACUViewModel. When the context changes, it relabels the serial-number and
' password prompts for three ACU panel types, wraps a Panel in a PanelViewModel for the inner
' content, and rearranges the grid for ECU. Specific bindings are forced to re-read their sources
' on load and after each context change. Click and mouse handlers write back into the underlying
' panel through whichever context type is present.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Valvivio.ResourceTools

Public Class PanelSetup
    Private Sub PanelSetup_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' Pulls current source values into the IsEnabled targets of three sections; it runs only from
    ''' Loaded, not on later context changes.
    ''' </summary>
    Private Sub UpdatePermissionBindings()

        Me.PanelInfo.GetBindingExpression(IsEnabledProperty).UpdateTarget() 'this binding requires update because its options are changed to broader scope by code later

        Me.CommunicationInfo.GetBindingExpression(IsEnabledProperty).UpdateTarget() 'this binding requires update because its options are changed to broader scope by code later
        Me.FirmwareAndPing.GetBindingExpression(IsEnabledProperty).UpdateTarget() 'this binding requires update because its options are changed to broader scope by code later
    End Sub

    Private Sub PanelSetup_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' Defaults come first so a context matching neither branch below, including Nothing, still
        ' shows the serial number and password labels.
        Me.SerialNumberPrompt.Content = LocalizationExtension.GetResource("SerialNumber", Nothing) 'set the default 
        Me.PasswordPrompt.Content = LocalizationExtension.GetResource("Password", Nothing)

        ' IsSubclassOf is false for Panel itself, so an object whose exact type is Panel gets no
        ' PanelViewModel, relabeling or layout change.
        If Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType.IsSubclassOf(GetType(Panel)) Then
            Dim pvm = New PanelViewModel(DataContext)
            Me.PanelContent.DataContext = pvm
            Dim p = DirectCast(DataContext, Panel)
            If p.PanelType = Enums.PanelType.ACU_ACE8000 Or p.PanelType = Enums.PanelType.ACU_Acuity Or p.PanelType = Enums.PanelType.Intrepid_ACU Then
                Me.SerialNumberPrompt.Content = LocalizationExtension.GetResource("MACAddress", Nothing)
                Me.PasswordPrompt.Content = LocalizationExtension.GetResource("DeviceAddress", Nothing)
            End If
            ' Select Case compares Type objects by equality, so only an exact ECU gets the stacked
            ' layout: communication moved to row 1 under the info section, both spanning two
            ' columns. Every other Panel subclass puts them side by side in row 0.
            Select Case Me.DataContext.GetType
                Case GetType(ECU)
                    Me.CommunicationInfo.Margin = New Thickness(5, 10, 5, 10)
                    Grid.SetRow(Me.CommunicationInfo, 1)
                    Grid.SetColumn(Me.CommunicationInfo, 0)
                    Grid.SetColumnSpan(Me.CommunicationInfo, 2)
                    Grid.SetColumnSpan(Me.PanelInfo, 2)
                Case Else
                    Me.CommunicationInfo.Margin = New Thickness(0, 0, 0, 0)
                    Grid.SetRow(Me.CommunicationInfo, 0)
                    Grid.SetColumn(Me.CommunicationInfo, 1)
                    Grid.SetColumnSpan(Me.CommunicationInfo, 1)
                    Grid.SetColumnSpan(Me.PanelInfo, 1)
            End Select
        ElseIf Me.DataContext IsNot Nothing AndAlso (Me.DataContext.GetType = GetType(ACUViewModel) OrElse Me.DataContext.GetType.IsSubclassOf(GetType(ACUViewModel))) Then
            Dim acuvm = DirectCast(Me.DataContext, ACUViewModel)
            If acuvm IsNot Nothing AndAlso (acuvm.Panel.PanelType = Enums.PanelType.ACU_ACE8000 Or acuvm.Panel.PanelType = Enums.PanelType.ACU_Acuity Or acuvm.Panel.PanelType = Enums.PanelType.Intrepid_ACU) Then
                Me.SerialNumberPrompt.Content = LocalizationExtension.GetResource("MACAddress", Nothing)
                Me.PasswordPrompt.Content = LocalizationExtension.GetResource("DeviceAddress", Nothing)
            Else
                Me.SerialNumberPrompt.Content = LocalizationExtension.GetResource("SerialNumber", Nothing)
                Me.PasswordPrompt.Content = LocalizationExtension.GetResource("Password", Nothing)
            End If
        End If
        'Force a refresh of the panel status
        Me.ThePanelStatus.GetBindingExpression(Primitives.Selector.SelectedItemProperty).UpdateTarget()
    End Sub

    Private Sub ClearMasterPanel_Click(sender As Object, e As RoutedEventArgs)
        ' TypeOf also matches subclasses; any other context, or Nothing, leaves MasterPanel
        ' unchanged.
        If Me.DataContext IsNot Nothing AndAlso TypeOf Me.DataContext Is ACUViewModel Then
            CType(Me.DataContext, ACUViewModel).Panel.Communication.MasterPanel = Nothing
        ElseIf Me.DataContext IsNot Nothing AndAlso Me.DataContext.GetType.IsSubclassOf(GetType(Panel)) Then
            CType(Me.DataContext, Panel).Communication.MasterPanel = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Only an ACUViewModel context reacts; a Panel context does nothing.
    ''' </summary>
    Private Sub ThePanelStatus_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        Dim acuvm = TryCast(Me.DataContext, ACUViewModel)
        If acuvm IsNot Nothing Then
            Dim p = acuvm.Panel
            ' The sender is an Object, so its DataContext is read late-bound and converted to
            ' PanelStatus.
            Dim Status As Enums.PanelStatus = sender.DataContext
            If p IsNot Nothing Then
                p.SetPanelStatus(Status)
            End If
        End If
    End Sub
End Class
