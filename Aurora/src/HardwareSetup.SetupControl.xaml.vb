Imports System.Windows.Controls

''' <summary>
''' Interaction logic for HardwareSetup.xaml
''' </summary>
Partial Public Class HardwareSetup
    Inherits Page
    Implements IAuroraSetupControl

    Private Delegate Sub ClosePopupDelegate()

    ''' <summary>
    ''' These delegates take no parameters, so handlers get no sender or event data.
    ''' </summary>
    Public Delegate Sub DetailsDisplayedEventHandler()

    Public Delegate Sub SearchDisplayedEventHandler()

#Region "IAuroraSetupControl"

    Public ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Shows the hardware of the site: a new SiteViewModel becomes the DataContext, the site is
    ''' selected in SitesListing and the page starts on its search (all hardware) view.
    ''' </summary>
    Friend Sub Initialize(site As Site)
        DataContext = New SiteViewModel(site)
        SitesListing.SelectedItem = site
        _previousTabIndex = 0
        RaiseEvent SearchDisplayed()
    End Sub

    Private Sub IAuroraSetupControl_Initialize(site As Site) Implements IAuroraSetupControl.Initialize
        Initialize(site)
    End Sub

    Private Function IAuroraSetupControl_Save() As Boolean Implements IAuroraSetupControl.Save
        Return Save()
    End Function

    ''' <summary>
    ''' The item shown on the tab (the selected one when tabName is empty): panel, bank, door
    ''' group, video device or intrusion panel, which Save(tabName) saves.
    ''' </summary>
    Private Function ShownHardware(ByVal tabName As String) As Base
        If String.IsNullOrEmpty(tabName) Then
            Dim tab As TabItem = TryCast(PanelTabs.SelectedItem, TabItem)
            If tab Is Nothing Then Return Nothing
            tabName = tab.Name
        End If
        Select Case tabName
            Case "ACUsTab"
                Return TryCast(PanelListing.SelectedItem, Base)
            Case "ElevatorsTab"
                Return TryCast(ElevatorBankListing.SelectedItem, Base)
            Case "AllDoorGroupsTab"
                If DoorGroupTabs.SelectedItem Is BestDoorGroupTab Then Return TryCast(BestDoorGroupListing.SelectedItem, Base)
                Return TryCast(DoorGroupListing.SelectedItem, Base)
            Case "VideoDeviceTab"
                Return TryCast(VideoDeviceListing.SelectedItem, Base)
            Case "IntrusionTab"
                Return TryCast(IntrusionListing.SelectedItem, Base)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns True when the hardware shown on the tab has no unsaved changes, when the user chose
    ''' No (the changes are rejected) or when Save succeeded; False on Cancel or a failed save.
    ''' </summary>
    Public Function ConfirmExit(Optional ByVal tabName As String = "") As Boolean
        Dim shown As Base = ShownHardware(tabName)
        If shown Is Nothing OrElse Not (shown.WasModified OrElse shown.IsNew) Then Return True
        Select Case MessageBox.Show(ResourceTools.LocalizationExtension.GetResource("SaveChangesQuestion", Nothing).ToString(), ResourceTools.LocalizationExtension.GetResource("ConfirmExit", Nothing).ToString(), MessageBoxButton.YesNoCancel, MessageBoxImage.Warning)
            Case MessageBoxResult.Yes
                Return Save(tabName)
            Case MessageBoxResult.No
                Using New WaitCursor
                    shown.RejectChanges()
                End Using
                Return True
            Case Else
                Return False
        End Select
    End Function

    Private Function IAuroraSetupControl_ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Return ConfirmExit()
    End Function

    ''' <summary>
    ''' Leaving the page asks ConfirmExit first; while the database is unreachable leaving is
    ''' refused, so changes are neither saved nor discarded.
    ''' </summary>
    Private Sub NavigationService_Navigating(sender As Object, e As System.Windows.Navigation.NavigatingCancelEventArgs)
        If DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler NavigationService.Navigating, AddressOf NavigationService_Navigating
        Else
            e.Cancel = True
        End If
    End Sub

    ''' <summary>
    ''' Moves the keyboard focus to the element once the current input is handled, so that the Tab
    ''' key handling that asks for it is not undone by the default focus move.
    ''' </summary>
    Private Sub DelayedFocus(ByVal element As Object)
        Dim target As IInputElement = TryCast(element, IInputElement)
        If target Is Nothing Then Return
        Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, New Action(Sub() Keyboard.Focus(target)))
    End Sub

    ''' <summary>Reloads the site's panels, banks, door groups and video devices.</summary>
    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        Dim vm As SiteViewModel = TryCast(DataContext, SiteViewModel)
        If vm Is Nothing OrElse vm.Site Is Nothing Then Return
        vm.Site.RefreshPanels()
        vm.Site.RefreshElevatorBanks()
        vm.Site.DoorGroups.Refresh(True)
        vm.Site.BestDoorGroups.Refresh(True)
        vm.VideoDevices.Refresh(True)
    End Sub

    Private Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles SitesListing.SelectionChanged
        _pageManager.SitesListing_SelectionChanged(sender, e)
    End Sub

#End Region

End Class
