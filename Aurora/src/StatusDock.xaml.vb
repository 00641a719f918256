' Hosts the status window's docking area. The constructor builds the role-filtered widget catalog,
' restores saved bounds, hidden entries and dock layout from the user's preferences, and closes
' the parent window when the database cannot be reached. Double-clicking a catalog entry adds its
' widget as a new pane group inside the container tagged WidgetContainer, and the context menu
' hides entries while recording their type names in BlacklistedWidgets. SerializeLayout writes the
' layout back to the preferences, a maximize request is turned into sizing the parent to the
' monitor's work area, and Dispose removes and disposes each docked widget.
Option Explicit On
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Markup
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Docking
Imports System.Windows.Controls
Imports System.Windows.Interop
Imports Valvivio.ResourceTools

Public Class StatusDock
    Implements IDisposable

    ''' <summary>
    ''' This index makes GetSystemMetrics return the number of display monitors.
    ''' </summary>
    Private Const SM_CMONITORS As Integer = 80

    ''' <summary>
    ''' This is the backing collection bound to SelectableWidgets. PopulateWidgetList clears and
    ''' refills it, and the bound UI sees the changes through ObservableCollection notifications.
    ''' </summary>
    Private _list As New WidgetDescriptorCollection()
    ''' <summary>
    ''' Set once Dispose has run, so later calls do nothing.
    ''' </summary>
    Dim disposedValue As Boolean

    Sub New(parent As Window)
        InitializeComponent()
        ' ParentWindow must be assigned before the layout restore below moves and resizes it, and
        ' before any StateChanged event reaches the handler.
        Me.ParentWindow = parent
        AddHandler parent.StateChanged, AddressOf ParentWindow_StateChanged
        ' The catalog must exist before the blacklist loop below, which walks
        ' SelectableWidgets.Items to collapse hidden entries.
        PopulateWidgetList()

        ' CType throws here if the principal is not a ValvivioPrincipal; PopulateWidgetList just
        ' exits in that case.
        Dim kp As ValvivioPrincipal = CType(Thread.CurrentPrincipal, ValvivioPrincipal)

        If kp.Preferences IsNot Nothing Then
            If kp.Preferences.SerializedStatusLayout IsNot Nothing Then
                Try
                    ' Any exception while deserializing or applying the saved layout is caught
                    ' below and only reported, and the rest of the restore is skipped.
                    Dim xs As New Xml.Serialization.XmlSerializer(GetType(LayoutSerializer.StatusWindow))
                    Dim statusWindow As LayoutSerializer.StatusWindow
                    Dim rect As Rect

                    Using strm As New IO.MemoryStream(kp.Preferences.SerializedStatusLayout)
                        statusWindow = TryCast(xs.Deserialize(strm), LayoutSerializer.StatusWindow)
                    End Using

                    ' RestoreBounds is stored in Rect's text form. For example, "100,50,800,600"
                    ' gives Left 100, Top 50, Width 800 and Height 600.
                    rect = Rect.Parse(statusWindow.RestoreBounds)

                    ParentWindow.Left = rect.Left
                    ParentWindow.Top = rect.Top
                    ParentWindow.Width = rect.Width
                    ParentWindow.Height = rect.Height

                    If statusWindow.WidgetBlacklist IsNot Nothing Then
                        ' Saved entries are widget type names produced by Type.ToString, the same
                        ' form that BlacklistWidget_Click records.
                        Me.BlacklistedWidgets.AddRange(statusWindow.WidgetBlacklist)

                        For index As Integer = 0 To Me.SelectableWidgets.Items.Count - 1
                            Dim widgetDescriptor As WidgetDescriptor = CType(Me.SelectableWidgets.Items(index), WidgetDescriptor)

                            ' A saved name for a widget the user has no role for matches nothing
                            ' in the catalog, but it stays in BlacklistedWidgets.
                            If Me.BlacklistedWidgets.Contains(widgetDescriptor.WidgetType.ToString) Then
                                widgetDescriptor.Visibility = Visibility.Collapsed
                            End If
                        Next
                    End If

                    ' This rebuilds the saved panes inside WidgetArea. It runs last, so bounds and
                    ' hidden entries are already applied if it throws.
                    statusWindow.Docking.PopulateRadDocking(Me.WidgetArea)
                Catch ex As Exception
                    MessageBox.Show(CStr(LocalizationExtension.GetResource("InvalidStatusLayoutMessage", Nothing)), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Information)
                End Try
            End If
        End If

        ' The parent window is closed before the error box is shown, so the message appears
        ' without the status window behind it.
        If (Not DAL.DbExtensions.DatabaseState.CanConnect) Then
            parent.Close()
            MessageBox.Show(Utils.GetResource("DatabaseNotFoundMessage"), FileAttributes.AssemblyTitle, MessageBoxButton.OK, MessageBoxImage.Error)
        End If
    End Sub

    Private Sub PopulateWidgetList()
        Dim kp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        ' With no ValvivioPrincipal the list stays empty and ItemsSource is never set.
        If kp Is Nothing Then Exit Sub
        ' Clearing first makes a repeated call rebuild the catalog rather than duplicate it.
        If _list.Count > 0 Then _list.Clear()

        ' Each role adds one or more descriptors, and the order of these checks is the order shown
        ' in the catalog. One role can unlock several widgets; for example, View-PanelStatus adds
        ' four.
        If (kp.IsInRole("View-DoorStatus")) Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("DoorStatus", Nothing)), .WidgetType = GetType(DoorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusDoor.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("ReaderStatus", Nothing)), .WidgetType = GetType(ReaderStatusWidget), .IconPath = "/Aurora;component/Resources/Images/ReaderImage.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("EPlexDoorStatus", Nothing)), .WidgetType = GetType(EPlexDoorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusEPlexDoor.png"})
        End If

        If (kp.IsInRole("View-InputStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("InputStatus", Nothing)), .WidgetType = GetType(InputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusInput.png"})
        If (kp.IsInRole("View-OutputStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("AuxiliaryOutputStatus", Nothing)), .WidgetType = GetType(AuxiliaryOutputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusAuxiliaryOutput.png"})
        If (kp.IsInRole("View-IOCBInputStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("IOCBInputStatus", Nothing)), .WidgetType = GetType(IOCBInputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusIOCBInput.png"})
        If (kp.IsInRole("View-IOCBOutputStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("IOCBOutputStatus", Nothing)), .WidgetType = GetType(IOCBOutputStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusIOCBOutput.png"})

        If (kp.IsInRole("View-OnlineTransactions")) Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("OnlineTransactions", Nothing)), .WidgetType = GetType(OnlineTransactionWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReader.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("CredentialTransactionPhotos", Nothing)), .WidgetType = GetType(CredentialTransactionPhotosWidget), .IconPath = "/Aurora;component/Resources/Images/StatusTransPhoto.png"})
        End If

        If (kp.IsInRole("View-FloorStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("FloorStatus", Nothing)), .WidgetType = GetType(FloorStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusFloor.png"})

        If (kp.IsInRole("View-PanelStatus")) Then
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("PanelCardCount", Nothing)), .WidgetType = GetType(PanelCardCountWidget), .IconPath = "/Aurora;component/Resources/Images/StatusCardCount.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("PanelStatus", Nothing)), .WidgetType = GetType(PanelStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusPanel2.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("ResetAntiPassback", Nothing)), .WidgetType = GetType(ResetAntiPassbackWidget), .IconPath = "/Aurora;component/Resources/Images/StatusResetAntiPassback.png"})
            _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("ReaderDiagnostics", Nothing)), .WidgetType = GetType(ReaderDiagWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReaderDiagnostics2.png"})
        End If

        If (kp.IsInRole("View-ScheduleStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("TimeZoneStatus", Nothing)), .WidgetType = GetType(TimeZoneStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusSchedule.png"})
        If (kp.IsInRole("View-IntrusionPartitionStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("IntrusionPartitionStatus", Nothing)), .WidgetType = GetType(PartitionStatusWidget), .IconPath = "/Aurora;component/Resources/Images/PartitionImage.png"})
        If (kp.IsInRole("View-IntrusionZoneStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("IntrusionZoneStatus", Nothing)), .WidgetType = GetType(ZoneStatusWidget), .IconPath = "/Aurora;component/Resources/Images/ZoneImage.png"})
        If (kp.IsInRole("View-IntrusionAreaStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("IntrusionAreaStatus", Nothing)), .WidgetType = GetType(AreaStatusWidget), .IconPath = "/Aurora;component/Resources/Images/AreaImage.png"})
        If (kp.IsInRole("View-SoftwareConnectionsStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("SoftwareConnectionsWidget", Nothing)), .WidgetType = GetType(SoftwareConnectionsWidget), .IconPath = "/Aurora;component/Resources/Images/StatusSoftwareConnections.png"})

        If (kp.IsInRole("View-Visits")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("VisitStatus", Nothing)), .WidgetType = GetType(VisitStatusWidget), .IconPath = "/Aurora;component/Resources/Images/VisitsImage.png"})
        If (kp.IsInRole("View-People")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("PeopleLastSeenStatus", Nothing)), .WidgetType = GetType(PeopleLastSeenStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusPersonLastSeen.png"})

        If (kp.IsInRole("View-GatewayStatus")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("GatewayStatus", Nothing)), .WidgetType = GetType(GatewayStatusWidget), .IconPath = "/Aurora;component/Resources/Images/StatusReader.png"})
        If (kp.IsInRole("View-EPlexOperation")) Then _list.Add(New WidgetDescriptor() With {.Description = CStr(LocalizationExtension.GetResource("EPlexOperations", Nothing)), .WidgetType = GetType(EPlexOperationWidget), .IconPath = "/Aurora;component/Resources/Images/TransactionsImage.png"})

        ' The same collection instance is assigned each time the catalog is built.
        Me.SelectableWidgets.ItemsSource = _list
    End Sub

    ''' <summary>
    ''' Disallow tabbed docking.
    ''' </summary>
    Private Sub WidgetArea_PreviewShowCompass(ByVal sender As Object, ByVal e As PreviewShowCompassEventArgs)
        e.Compass.IsCenterIndicatorVisible = False
    End Sub
    Private Sub WidgetSelection_PreviewShowCompass(sender As System.Object, e As Global.Telerik.Windows.Controls.Docking.PreviewShowCompassEventArgs)
        ' The catalog pane accepts no docking at all, so every compass indicator is hidden.
        ' WidgetArea, by contrast, hides only the centre one.
        e.Compass.IsLeftIndicatorVisible = False
        e.Compass.IsTopIndicatorVisible = False
        e.Compass.IsCenterIndicatorVisible = False
        e.Compass.IsRightIndicatorVisible = False
        e.Compass.IsBottomIndicatorVisible = False
    End Sub

    Private Sub TextBlock_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        ' Only a double click adds a widget; single clicks are ignored.
        If e.ClickCount = 2 Then
            Dim target As RadSplitContainer = Nothing

            ' Find the WidgetContainer on the docking area
            For Each item In Me.WidgetArea.Items
                ' The target is the first WidgetArea item whose serialization tag is
                ' WidgetContainer. When there is none, the double click does nothing.
                If String.Equals(RadDocking.GetSerializationTag(item), "WidgetContainer") Then
                    target = DirectCast(item, RadSplitContainer)
                    Exit For
                End If
            Next

            If target IsNot Nothing Then
                Dim rpg As New RadPaneGroup()
                ' The clicked element's DataContext is the catalog entry, whose GetWidget supplies
                ' the pane. Each double click wraps that pane in a new pane group docked at the
                ' top and appends it to the container.
                Dim rp As RadPane = TryCast(e.OriginalSource.DataContext, WidgetDescriptor).GetWidget()
                rpg.AddItem(rp, DockPosition.Top)
                target.Items.Add(rpg)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Writes the layout into the preferences and saves them; with no ValvivioPrincipal nothing is
    ''' saved.
    ''' </summary>
    Friend Sub SerializeLayout()
        ' The snapshot is built from the current window using the same StatusWindow type that the
        ' constructor reads back.
        Dim sw As LayoutSerializer.StatusWindow = LayoutSerializer.StatusWindow.CreateFromWindow(Me)
        Dim xs As New Xml.Serialization.XmlSerializer(GetType(LayoutSerializer.StatusWindow))
        Dim kp As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If kp IsNot Nothing Then
            Using strm As New IO.MemoryStream()
                xs.Serialize(strm, sw)
                ' The bytes are copied out while the stream is still open. They become the
                ' SerializedStatusLayout that the constructor deserializes the next time a
                ' StatusDock is created.
                kp.Preferences.SerializedStatusLayout = strm.ToArray
            End Using
            kp.Preferences.SaveStatusLayout()
        End If
    End Sub

    ''' <summary>
    ''' Set by the constructor. The layout restore and the maximize handling move and size this
    ''' window.
    ''' </summary>
    Public Property ParentWindow As Window

    Private Sub ParentWindow_StateChanged(sender As Object, e As EventArgs)

        Dim w As Window = CType(sender, Window)

        ' Is Being Maximized
        If w.WindowState = WindowState.Maximized Then
            ' The window handle is needed both for the monitor lookup and for the device-to-WPF
            ' transform below.
            Dim hwnd As IntPtr = (New WindowInteropHelper(ParentWindow)).Handle
            Dim hmonitor As IntPtr = Nothing

            ' When the monitor-count metric reads zero, a fixed handle value is passed on instead
            ' of asking which monitor holds the window.
            If (Interop.Win32.GetSystemMetrics(SM_CMONITORS) = 0) Then
                hmonitor = New IntPtr(&HBAADF00D)
            Else
                hmonitor = Interop.Win32.MonitorFromWindow(New HandleRef(Nothing, hwnd), Interop.MONITOR_FLAGS.MONITOR_DEFAULTTONEAREST)
            End If

            Dim mi As New Interop.MONITORINFO
            ' cbSize must hold the structure's size before GetMonitorInfo will fill the structure.
            mi.cbSize = System.Runtime.InteropServices.Marshal.SizeOf(mi)

            ' If GetMonitorInfo fails, nothing is changed and the window stays maximized.
            If (Interop.Win32.GetMonitorInfo(New HandleRef(Nothing, hmonitor), mi) <> False) Then
                Dim src As HwndSource = HwndSource.FromHwnd(hwnd)
                ' TransformFromDevice converts physical pixels to WPF device-independent units. At
                ' 144 DPI it scales by 96/144, so a work area 1920 pixels wide becomes 1280 units.
                Dim matrix As Media.Matrix = src.CompositionTarget.TransformFromDevice
                Dim rc As Interop.RECT = mi.rcWork
                Dim ptTopLeft As Point = matrix.Transform(New Point(rc.left, rc.top))
                ' This point holds the work area's pixel width and height rather than a corner, so
                ' after the transform it is used directly as Width and Height. For example, rcWork
                ' 0,0,1920,1040 at 96 DPI gives Width 1920 and Height 1040.
                Dim ptBottomRight As Point = matrix.Transform(New Point(Math.Abs(rc.right - rc.left), Math.Abs(rc.bottom - rc.top)))
                ParentWindow.Left = ptTopLeft.X
                ParentWindow.Top = ptTopLeft.Y
                ParentWindow.Width = ptBottomRight.X
                ParentWindow.Height = ptBottomRight.Y
                ' Returning to Normal with work-area bounds fills the monitor without covering the
                ' taskbar. The state change raises StateChanged again, but it is not Maximized, so
                ' nothing more happens.
                ParentWindow.WindowState = WindowState.Normal
            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds the type names of hidden catalog entries. It is filled from the saved layout and by
    ''' the context menu, and emptied by ShowAllWidgets_Click.
    ''' </summary>
    Friend Property BlacklistedWidgets As New List(Of String)

    Private Sub BlacklistWidget_Click(sender As Object, e As RoutedEventArgs)
        ' The menu item's DataContext is the catalog entry it was opened on. Only that entry is
        ' collapsed; a widget already docked in WidgetArea stays where it is.
        Dim widget As WidgetDescriptor = CType(CType(e.Source, MenuItem).DataContext, WidgetDescriptor)
        widget.Visibility = Visibility.Collapsed
        BlacklistedWidgets.Add(widget.WidgetType.ToString)
    End Sub

    Private Sub ShowAllWidgets_Click(sender As Object, e As RoutedEventArgs)
        For Each widget As WidgetDescriptor In SelectableWidgets.Items
            If widget.Visibility = Windows.Visibility.Collapsed Then
                widget.Visibility = Windows.Visibility.Visible
            End If
        Next
        ' Clears every name, including saved names for widgets that are not in this user's
        ' catalog.
        BlacklistedWidgets.Clear()
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' ToList takes a copy first because RemoveFromParent changes WidgetArea.Panes
                ' during the loop. Each pane is cast to Widget.
                For Each widget As Widget In WidgetArea.Panes.ToList()
                    widget.RemoveFromParent()
                    widget.Dispose()
                Next
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Follows the standard dispose pattern so that cleanup runs only through Dispose(True).
        GC.SuppressFinalize(Me)
    End Sub
End Class


''' <summary>
''' A non-generic subclass of ObservableCollection for the widget catalog; it adds no members.
''' </summary>
Public Class WidgetDescriptorCollection
    Inherits ObservableCollection(Of WidgetDescriptor)
End Class
