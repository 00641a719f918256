' Code-behind for a WPF page that edits map templates. It sets the editing layer, loads a map
' chosen from a listing, imports or clears a background image, starts dragging devices onto the
' map, opens colour picker popups and turns keys into zoom, undo and redo. Most actions go through
' the named element theMap, which DataContextChanged also hands to the editorVM resource so the
' key, refresh and style handlers reach it as evm.Template. The host drives the page through
' IAuroraSetupControl: Initialize sets a SiteViewModel as DataContext, which wires the site into
' theMap, and Save, Refresh and ConfirmExit follow. Navigating away is cancelled unless the
' database can connect and the map agrees to exit, and the remaining handlers are collection-view
' filters for the device lists.
Imports Valvivio.Enums
Imports Valvivio.ResourceTools
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Navigation

''' <summary>
''' The page both shows the editor and acts as the setup control the host calls, owning one page
''' manager that it forwards site selection to.
''' </summary>
Public Class ActiveMapTemplateEditor : Inherits Page
    Implements IAuroraSetupControl

    ''' <summary>
    ''' Holds the DataContext of the device item pressed last, so a following mouse move can package
    ''' it as drag data; it is cleared when the left button is released over the page.
    ''' </summary>
    Dim _itemBeingDragged As Object
    Dim parentPage As Window
    Dim mainDockPanel As Grid
    ''' <summary>
    ''' Created with this page as its owner; PageManager exposes it and
    ''' SitesListing_SelectionChanged forwards to it.
    ''' </summary>
    Private _pageManager As New AuroraSetupPageManager With {.Owner = Me}

    ''' <summary>
    ''' Page Constructor
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Finishes Initializing the page once it is loaded.
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub ActiveMapTemplateEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        'Update Permission Dependent Bindings
        UpdatePermissionBindings()
        'Add a navigate clean-up check
        AddHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating
        ' Refreshing the reader panel view makes its filter run again now that the page is loaded.
        CType(ReaderSV.FindResource("ReaderPanelsCVS"), CollectionViewSource).View.Refresh()
        'Set Focus onto Open
        OpenMap.Focus()
    End Sub


    ''' <summary>
    ''' Updates Any relevent Bindings that depend on the User's Role Permissions
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        ' Re-reads the NewMap Visibility binding from its source, so a value that depends on the
        ' current user's roles is evaluated again.
        NewMap.GetBindingExpression(UIElement.VisibilityProperty).UpdateTarget()
    End Sub

    ''' <summary>
    ''' Catches the Change to the Selected Editing Layer
    ''' </summary>
    Private Sub CurrentLayerTabs_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' SelectionChanged bubbles up from nested selectors, so this check reacts only to events
        ' raised by the tab control itself.
        If Equals(sender, e.OriginalSource) Then
            If theMap IsNot Nothing Then
                If CurrentLayerTabs.SelectedContent IsNot Nothing Then
                    ' The tab order fixes the layer: index 0 is Device, 1 is Text, 2 is
                    ' Background, and any other index leaves the layer as it was. Reordering the
                    ' tabs means changing these cases.
                    Select Case CurrentLayerTabs.SelectedIndex
                        Case 0
                            theMap.EditorLayer = EditorLayer.Device
                        Case 1
                            theMap.EditorLayer = EditorLayer.Text
                        Case 2
                            theMap.EditorLayer = EditorLayer.Background
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lets the user pick one image file and passes its bytes and its parsed image type to theMap
    ''' as the new template background.
    ''' </summary>
    Private Sub importMap_Click(sender As Object, e As RoutedEventArgs)
        Dim dialog As New Microsoft.Win32.OpenFileDialog()
        dialog.FileName = "Map" ' Default file name
        dialog.Filter = "All images|*.jpg;*.jpeg;*.jpe;*.bmp;*.gif;*.ico;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp|JPEG image|*.jpg;*.jpeg;*.jpe|Windows BMP image|*.bmp|GIF image|*.gif|PNG image|*.png|TIFF image|*.tif;*.tiff|JPEG XR|*.hpd;*.jxr;*.wdp"
        dialog.FilterIndex = 0
        dialog.Multiselect = False
        ' Show open file dialog box
        Dim result = dialog.ShowDialog()

        ' Process open file dialog box results
        If result = True Then
            ' Open the selected file to import
            For Each filename In dialog.FileNames
                Using fstream = New FileStream(filename, FileMode.Open, FileAccess.Read, FileShare.Read)
                    ' Lowercases the extension and drops its leading dot, e.g. "Floor.PNG" gives
                    ' "png", which TryParse then matches against ImageExtension names; with no
                    ' match, extension keeps its default value.
                    Dim extString = Path.GetExtension(filename).ToLower.Substring(1, Path.GetExtension(filename).Length - 1)
                    Dim extension As ImageExtension
                    [Enum].TryParse(extString, extension)

                    ' VB array bounds are upper indexes, so Length - 1 gives one element per byte,
                    ' e.g. a 2048-byte file yields 2048 elements.
                    Dim newFileBytes As Byte() = New Byte(fstream.Length - 1) {}
                    fstream.Read(newFileBytes, 0, CInt(fstream.Length))
                    theMap.ChangeTemplateBackground(newFileBytes, extension)
                End Using
            Next
        End If
    End Sub
    Private Sub removeBackgroundImag_Click(sender As Object, e As RoutedEventArgs)
        ' Passing Nothing for both the bytes and the type clears the background.
        theMap.ChangeTemplateBackground(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Marks the pressed device as the one theMap should add and remembers the sender's data for a
    ''' drag that may follow.
    ''' </summary>
    Private Sub DeviceItem_PreviewMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        theMap.DeviceToAdd = CType(TryCast(e.OriginalSource, FrameworkElement).DataContext, Device)
        _itemBeingDragged = CType(sender, FrameworkElement).DataContext

    End Sub

    Private Sub DeviceItem_PreviewMouseMove(sender As Object, e As MouseEventArgs)
        ' A drag starts only while the left button is held; DoDragDrop blocks until the drop
        ' completes or is cancelled, and its result is not used.
        If e.LeftButton = MouseButtonState.Pressed Then
            Dim dragElement As FrameworkElement = TryCast(e.OriginalSource, FrameworkElement)
            ' The data travels under the custom format name "deviceFormat", so a drop target has
            ' to ask for that same name to read it.
            Dim itemData = New DataObject("deviceFormat", _itemBeingDragged)
            ' Copy the data from the list box item to a new drag DataObject.
            Dim dde As DragDropEffects = DragDrop.DoDragDrop(dragElement, itemData, DragDropEffects.All)
        End If
    End Sub

    Private Sub ActiveMapTemplateEditor_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles Me.MouseLeftButtonUp
        _itemBeingDragged = Nothing
    End Sub

    Private Sub NewMap_Click(sender As Object, e As RoutedEventArgs)
        ' Checks the thread's principal for the Add-Maps role; without it the user gets an error
        ' built from resource strings and no map is created.
        If Not TryCast(Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Maps") Then
            Dim permission As String = GetResource("Map", Nothing)
            Dim message As String = String.Format(GetResource("NoPermissionToAdd", Nothing), permission)

            MessageBox.Show(message, permission, MessageBoxButton.OK, MessageBoxImage.Error)
            Exit Sub
        End If

        ' The site comes from the current SiteViewModel before AddNewMap, so the new map belongs
        ' to the selected site.
        theMap.Site = CType(DataContext, SiteViewModel).Site
        theMap.AddNewMap()
    End Sub

    Private Sub ActiveMapTemplateEditor_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        If DataContext IsNot Nothing Then
            ' Only a SiteViewModel is acted on: theMap gets its site and the shared editorVM
            ' resource is pointed at theMap.
            If TypeOf DataContext Is SiteViewModel Then
                theMap.Site = CType(DataContext, SiteViewModel).Site
                Dim evm = CType(FindResource("editorVM"), TemplateEditorViewModel)
                evm.Template = theMap
            End If
        End If
    End Sub

    ''' <summary>
    ''' The listing works as a picker. Choosing an item loads it into theMap, refreshes it and
    ''' closes the OpenMap toggle. Resetting the index to -1 re-enters this handler, which the first
    ''' guard ends at once, and lets the same map be picked again later.
    ''' </summary>
    Private Sub MapListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        If MapListing.SelectedIndex < 0 Then Return

        If MapListing.SelectedValue IsNot Nothing Then
            theMap.Load(CType(MapListing.SelectedValue, Map))
            CType(MapListing.SelectedValue, Map).Refresh(False)
            OpenMap.IsChecked = False
        End If

        MapListing.SelectedIndex = -1
    End Sub

    Private Sub MapListing_MouseLeave(sender As Object, e As MouseEventArgs)
        'Toggle the ListView Off
        OpenMap.IsChecked = False
    End Sub

    ''' <summary>
    ''' Each colour swatch opens its picker popup on mouse up, and the popup closes when the pointer
    ''' leaves it; the five pairs below follow the same pattern.
    ''' </summary>
    Private Sub Color1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Color1PickerPopup.IsOpen = True
    End Sub

    Private Sub Color1PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Color1PickerPopup.IsOpen = False
    End Sub

    Private Sub Color2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        Color2PickerPopup.IsOpen = True
    End Sub

    Private Sub Color2PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        Color2PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        TextColor1PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor1PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        TextColor1PickerPopup.IsOpen = False
    End Sub

    Private Sub TextColor2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        TextColor2PickerPopup.IsOpen = True
    End Sub

    Private Sub TextColor2PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        TextColor2PickerPopup.IsOpen = False
    End Sub

    Private Sub DeviceColor1_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DeviceColor1PickerPopup.IsOpen = True
    End Sub

    Private Sub DeviceColor1PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        DeviceColor1PickerPopup.IsOpen = False
    End Sub

    Private Sub DeviceColor2_MouseUp(sender As Object, e As MouseButtonEventArgs)
        DeviceColor2PickerPopup.IsOpen = True
    End Sub

    Private Sub DeviceColor2PickerPopup_MouseLeave(sender As Object, e As MouseEventArgs)
        DeviceColor2PickerPopup.IsOpen = False
    End Sub

    Private Sub CloseOpenTemplatePopup_Click(sender As Object, e As RoutedEventArgs)
        Dim popup = OpenTemplatePopup
        If popup IsNot Nothing Then popup.IsOpen = False
    End Sub

    Private Sub SaveMap_Click(sender As Object, e As RoutedEventArgs)
        theMap.Save()
    End Sub

    ''' <summary>
    ''' Returns True when theMap.Save completes. On an exception it logs the exception text and
    ''' stack trace, shows a resource-based error and returns False.
    ''' </summary>
    Public Function Save() As Boolean Implements IAuroraSetupControl.Save
        Dim success As Boolean = False

        Try
            theMap.Save()
            success = True
        Catch ex As Exception
            success = False
            Dim message As String = GetResource("SaveError", Nothing)
            ErrorManagement.LogError($"Save Error{Environment.NewLine}{ex.ToString}{Environment.NewLine}{ex.StackTrace}")
            Dim caption As String = GetResource("Map", Nothing)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        Return success
    End Function

    Public Sub Refresh() Implements IAuroraSetupControl.Refresh
        If DataContext IsNot Nothing Then
            If TypeOf DataContext Is SiteViewModel Then
                Dim evm = CType(FindResource("editorVM"), TemplateEditorViewModel)
                ' Refreshes the map held by editorVM, cast to AuroraMap, then runs the reader
                ' panel view's filter again.
                If evm IsNot Nothing AndAlso evm.Template IsNot Nothing Then CType(evm.Template, AuroraMap).Refresh()
                CType(ReaderSV.FindResource("ReaderPanelsCVS"), CollectionViewSource).View.Refresh()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks theMap whether leaving is allowed; on True it loads Nothing into theMap, and on False
    ''' the current map stays loaded.
    ''' </summary>
    Public Function ConfirmExit() As Boolean Implements IAuroraSetupControl.ConfirmExit
        Dim result As Boolean = theMap.ConfirmExit
        If result Then theMap.Load(Nothing)
        Return result
    End Function

    ''' <summary>
    ''' Shortcuts act on editorVM.Template: main or keypad plus zooms in, minus zooms out, Ctrl+Z
    ''' undoes and Ctrl+Y redoes. They fire on KeyUp, so each press acts once on release, and
    ''' Handled stops further routing.
    ''' </summary>
    Private Sub TemplateEditor_KeyUp(sender As Object, e As KeyEventArgs) Handles Me.KeyUp
        Dim evm = CType(FindResource("editorVM"), TemplateEditorViewModel)
        If evm?.Template IsNot Nothing Then
            If e.Key = Key.OemPlus Or e.Key = Key.Add Then
                evm.Template.IncreaseZoom()
                e.Handled = True
            ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then
                evm.Template.DecreaseZoom()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Z Then
                evm.Template.Undo()
                e.Handled = True
            ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Y Then
                evm.Template.Redo()
                e.Handled = True
            End If
        End If
    End Sub

    ReadOnly Property PageManager As AuroraSetupPageManager Implements IAuroraSetupControl.PageManager
        Get
            Return _pageManager
        End Get
    End Property

    ''' <summary>
    ''' Setting DataContext raises DataContextChanged, which gives theMap the site; selecting the
    ''' site in SitesListing then raises its SelectionChanged handler when the selection changes.
    ''' </summary>
    Friend Sub Initialize(targetSite As Site) Implements IAuroraSetupControl.Initialize
        DataContext = New SiteViewModel(targetSite)
        SitesListing.SelectedItem = targetSite
    End Sub

    Protected Friend Sub SitesListing_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        _pageManager.SitesListing_SelectionChanged(sender, e)
        ' Guarded by IsLoaded and a non-null View, because Initialize can select a site before the
        ' page has loaded.
        If IsLoaded AndAlso CType(ReaderSV.FindResource("ReaderPanelsCVS"), CollectionViewSource).View IsNot Nothing Then CType(ReaderSV.FindResource("ReaderPanelsCVS"), CollectionViewSource).View.Refresh()
    End Sub

#Region "Binding Sources"
    Private Sub NavigationService_Navigating(sender As Object, e As NavigatingCancelEventArgs)
        ' Leaving is allowed only when the database can connect and ConfirmExit returns True, and
        ' then the handler detaches itself. AndAlso means ConfirmExit, which may load Nothing into
        ' the map, is not called while the database is unreachable. Every other case cancels the
        ' navigation.
        If DAL.DbExtensions.DatabaseState.CanConnect AndAlso ConfirmExit() Then
            RemoveHandler Me.NavigationService.Navigating, AddressOf NavigationService_Navigating
            Return
        End If
        e.Cancel = True
    End Sub

    Private Sub ApplyStyleFormats_Click(sender As Object, e As RoutedEventArgs)
        Dim evm = CType(FindResource("editorVM"), TemplateEditorViewModel)
        ' Applies the current format configuration only when editorVM holds a template.
        If evm?.Template IsNot Nothing Then evm.Template.ApplyCurrentFormatConfiguration()
    End Sub

    Private Sub CollectionViewSource_Filter(sender As Object, e As FilterEventArgs)
        ' Accepts every panel that isn't an ICU, so ICUs are hidden from this view.
        If TypeOf CType(e.Item, Panel) IsNot ICU Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    Private Sub EPlexWirelessCVS_Filter(sender As Object, e As FilterEventArgs)
        ' Only wireless EPlexDoor items pass; other doors and other item types are rejected.
        Dim door = TryCast(e.Item, EPlexDoor)

        If door IsNot Nothing AndAlso door.IsWireless Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Used by the IOCB Outputs list (Outputs uses FilteredACUsWithOutputsCVS_Filter). It accepts
    ''' only ACUs with at least one IOCB output and rejects any other item.
    ''' </summary>
    Private Sub FilteredACUsWithIOCBOutputsCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim acuItem = TryCast(e.Item, ACU)

        If acuItem IsNot Nothing AndAlso acuItem.IOCBOutputs IsNot Nothing AndAlso acuItem.IOCBOutputs.Count > 0 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub
    ''' <summary>
    ''' Same test as the IOCB outputs filter, applied to IOCBInputs: a non-ACU item or a null or
    ''' empty list is rejected.
    ''' </summary>
    Private Sub FilteredACUsWithIOCBInputsCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim acuItem = TryCast(e.Item, ACU)

        If acuItem IsNot Nothing AndAlso acuItem.IOCBInputs IsNot Nothing AndAlso acuItem.IOCBInputs.Count > 0 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Accepts ACUs with at least one auxiliary output; an ACU whose AuxiliaryOutputs.Count is 0 is
    ''' left out.
    ''' </summary>
    Private Sub FilteredACUsWithOutputsCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim acuItem = TryCast(e.Item, ACU)

        If acuItem IsNot Nothing AndAlso acuItem.AuxiliaryOutputs IsNot Nothing AndAlso acuItem.AuxiliaryOutputs.Count > 0 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

    ''' <summary>
    ''' Same pattern for general Inputs: a non-ACU item, a missing list or an empty one is rejected.
    ''' </summary>
    Private Sub FilteredACUsWithInputsCVS_Filter(sender As Object, e As FilterEventArgs)
        Dim acuItem = TryCast(e.Item, ACU)

        If acuItem IsNot Nothing AndAlso acuItem.Inputs IsNot Nothing AndAlso acuItem.Inputs.Count > 0 Then
            e.Accepted = True
        Else
            e.Accepted = False
        End If
    End Sub

#End Region

End Class
