Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Windows.Media.Imaging
Imports Valvivio.BaseClassLibrary
Imports System.Windows.Input
Imports Telerik.Windows.Controls
Imports System.Xml
Imports System.Windows.Shapes
Imports Telerik.Windows.Controls.ScheduleView
Imports System.Xml.Serialization
Imports System.Windows.Media.Animation
Imports System.ComponentModel
Imports System.Text.RegularExpressions
Imports Valvivio.Enums
Imports Valvivio.DAL.DbExtensions
Imports Valvivio.ResourceTools.LocalizationExtension

''' <summary>
''' Editor and viewer for one site map, built on AuroraTemplate. Load turns the map's stored XML
''' contents into children of three ink canvases: BackgroundLayer for images, shapes and strokes,
''' TextLayer for labels, and DeviceLayer for device controls and map links. Save walks the same
''' layers back into a SerializableTemplate and writes it to the map. When ReadOnly is set, the
''' control acts as a viewer: device controls refresh live, clicking a map link opens its target,
''' and zooming can move to a linked map. The undo history in stateWatcher decides whether Load,
''' ConfirmExit and Refresh ask about unsaved work.
''' </summary>
Public Class AuroraMap
Inherits AuroraTemplate
    ''' <summary>
    ''' Zoom level captured at the start of Load, before ClearTemplate resets Zoom to 1. Edit mode
    ''' restores it after the new map is built, so switching maps keeps the user's zoom. It starts
    ''' at 1.
    ''' </summary>
    Private _previousZoom As Double = 1

    ''' <summary>
    ''' The map now shown. When it is Nothing, both visibility properties return Collapsed,
    ''' MapHeight and MapWidth read 0 and ignore writes, and most commands do nothing. Only Load and
    ''' the Site setter assign it.
    ''' </summary>
    Private _map As Map

    Private _site As Site

    ''' <summary>
    ''' Changing the site empties the canvas and drops the current map, so items that belong to the
    ''' old site are not left on screen. The view model is pointed back at this control, and
    ''' TemplateVisibility is raised, which now gives Collapsed. No prompt for unsaved changes is
    ''' shown here, unlike Load.
    ''' </summary>
    Friend Property Site As Site
        Get
            Return _site
        End Get
        Set
            ClearTemplate()
            _site = Value
            _map = Nothing
            VM.Template = Me
            RaisePropertyChanged(TemplateVisibilityPropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Read-only view of _map; it changes only through Load or the Site setter.
    ''' </summary>
    Friend ReadOnly Property Map As Map
        Get
            Return _map
        End Get
    End Property

    ''' <summary>
    ''' Gives the same result as TemplateVisibility: Visible only while a map is loaded.
    ''' </summary>
    Public ReadOnly Property MapTemplateVisibility As Visibility
        Get
            If _map Is Nothing Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property

    ''' <summary>
    ''' Device chosen for DevicePlacement mode. The next left mouse down builds a status control
    ''' from it, and mouse up or ClearTemplate sets it back to Nothing, so each selection places at
    ''' most one device.
    ''' </summary>
    Private _deviceToAdd As Device

    Friend Property DeviceToAdd As Device
        Get
            Return _deviceToAdd
        End Get
        Set
            _deviceToAdd = Value
        End Set
    End Property

    Private _vm As AuroraMapViewModel

    ''' <summary>
    ''' The view model is created on first read. Its Template is set back to this control when
    ''' Template is unset, or when Template.Map and _map differ: one is Nothing and the other is
    ''' not, or both are set but compare unequal with the Map type's &lt;&gt; operator. Every caller
    ''' therefore gets a view model tied to the map now loaded.
    ''' </summary>
    Public ReadOnly Property VM As AuroraMapViewModel
        Get
            If _vm Is Nothing Then
                _vm = New AuroraMapViewModel(Me)
            End If

            If _vm.Template Is Nothing OrElse (_vm.Template.Map Is Nothing AndAlso _map IsNot Nothing) OrElse (Not _vm.Template.Map Is Nothing AndAlso _map Is Nothing) OrElse (Not _vm.Template.Map Is Nothing AndAlso _vm.Template.Map <> _map) Then
                _vm.Template = Me
            End If

            Return _vm
        End Get

    End Property

    ''' <summary>
    ''' Pass-through to the map's Height. A write stores the value on the map, copies it to Root
    ''' through SetSizeConstraints, and raises change notification. No undo entry is recorded,
    ''' unlike ChangeHeight. With no map loaded, a read gives 0 and a write is ignored.
    ''' </summary>
    Public Property MapHeight As Double
        Get
            If _map IsNot Nothing Then
                Return _map.Height
            End If

            Return 0
        End Get

        Set
            If _map IsNot Nothing Then
                _map.Height = Value
                SetSizeConstraints()
                RaisePropertyChanged(MapHeightPropertyChangedEventArgs)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Mirrors MapHeight for the width: the value is stored on the map, copied to Root and
    ''' announced, with no undo entry. It reads 0 and ignores writes when no map is loaded.
    ''' </summary>
    Public Property MapWidth As Double
        Get
            If _map IsNot Nothing Then
                Return _map.Width
            End If

            Return 0
        End Get

        Set
            If _map IsNot Nothing Then

                _map.Width = Value
                SetSizeConstraints()
                RaisePropertyChanged(MapWidthPropertyChangedEventArgs)
            End If

        End Set
    End Property

    ''' <summary>
    ''' Visible only while a map is loaded. The Site setter and the end of Load raise this
    ''' property's change.
    ''' </summary>
    Public ReadOnly Property TemplateVisibility As Visibility
        Get
            If _map Is Nothing Then
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get

    End Property

    ''' <summary>
    ''' Shared event-args instances are reused for every notification of these three properties, so
    ''' no new objects are created per change. NameOf keeps the names in step with the property
    ''' declarations.
    ''' </summary>
    Private TemplateVisibilityPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs(NameOf(TemplateVisibility))
    Private MapWidthPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs(NameOf(MapWidth))
    Private MapHeightPropertyChangedEventArgs As New ComponentModel.PropertyChangedEventArgs(NameOf(MapHeight))

    ''' <summary>
    ''' InitializeComponent has to run first, because the named XAML elements passed to Initalize
    ''' exist only after it. CurrentInkCanvas starts on DeviceLayer, so placement and drawing go to
    ''' the device layer until another mode changes it. The NameChange and TemplateZoomedIn handlers
    ''' attached here are removed again in AuroraMap_Unloaded.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        Initalize(Root, BackgroundLayer, TextLayer, MainpulatorsContainer,
                  MapScrollViewer, MapRootScaleTransform, DeviceLayer)

        CurrentInkCanvas = DeviceLayer

        _mapAboveCurrent = Nothing


        ' Keeps the map's Name in step with TemplateName. See MapNamePropertyChanged.
        AddHandler NameChange, AddressOf MapNamePropertyChanged
        _setTemplateSizeToBgImage = True

        ' Zoom gestures are passed to MapZoomedIn, which may move to a linked map.
        AddHandler TemplateZoomedIn, AddressOf MapZoomedIn

    End Sub

    ''' <summary>
    ''' Map link whose placement is Above; when zooming out in the viewer, DrillMap opens its
    ''' target. Load sets it from the saved links, and placing a new link can set it too. If several
    ''' Above links exist, the last one handled wins. ClearTemplate and LinkDeleted reset it.
    ''' </summary>
    Private _mapAboveCurrent As MapLink = Nothing

    ''' <summary>
    ''' Permission-driven visibility is applied once the control is in the visual tree, after its
    ''' bindings exist.
    ''' </summary>
    Private Sub AuroraMap_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        UpdatePermissionBindings()
    End Sub

    ''' <summary>
    ''' The binding on the delete button is re-evaluated first. In ReadOnly mode a local Collapsed
    ''' value then overrides it, so viewers never see the delete command, whatever the binding
    ''' returns.
    ''' </summary>
    Private Sub UpdatePermissionBindings()
        DeleteActiveMap.GetBindingExpression(VisibilityProperty).UpdateTarget()

        If [ReadOnly] Then
            DeleteActiveMap.SetValue(VisibilityProperty, Visibility.Collapsed)
        End If


    End Sub

    ''' <summary>
    ''' Replaces the shown map. The steps run in this order: settle unsaved changes, clear all
    ''' layers, assign the new map, deserialize its contents, rebuild background XAML and strokes,
    ''' recreate each saved item by content type, apply the background, reattach change tracking,
    ''' play the load animation, then set zoom and notify. Passing Nothing empties the editor; the
    ''' delete command uses this after a map is deleted. If the user cancels, or saving fails, the
    ''' current map stays loaded and nothing else changes.
    ''' </summary>
    Friend Sub Load(valvivioMap As Map)

        ' Captured here because ClearTemplate below resets Zoom to 1.
        _previousZoom = Zoom

        Dim doLoad As Boolean = True

        If _map IsNot Nothing Then
            ' The prompt appears only when the current map has undoable edits. A freshly loaded or
            ' just-saved map switches without asking.
            If stateWatcher.CanUndo Then
                Dim result As MessageBoxResult = MessageBox.Show(CStr(GetResource("UnsavedChangesPrompt", Nothing)), CStr(GetResource("UnsavedChangesTitle", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Question)
                ' Yes saves first. Load continues only if Save returns True. An exception from
                ' Save, such as the missing-name ArgumentNullException, is logged and shown, and
                ' the switch is cancelled.
                If result = MessageBoxResult.Yes Then
                    Try

                        doLoad = Save()
                    Catch ex As Exception
                        doLoad = False
                        Dim message As String = CStr(GetResource("SaveError", Nothing))
                        ErrorManagement.LogError($"Save Error{System.Environment.NewLine}{ex.ToString}{System.Environment.NewLine}{ex.StackTrace}")
                        MessageBox.Show(message, CStr(GetResource("Map", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                    End Try

                ElseIf result = MessageBoxResult.Cancel Then
                    ' Cancel keeps the user on the current map with its edits intact.
                    doLoad = False
                Else
                    ' No discards the edits. The history is cleared and the handler is removed
                    ' before RejectChanges, so any property notifications raised by the revert are
                    ' not handled by TemplatePropertyChanged.
                    stateWatcher.Clear()
                    RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged
                    _map.RejectChanges()
                End If
            End If
        End If

        If doLoad Then
            ' History is cleared on every path that continues, including after a successful save,
            ' so undo never reaches back into the previous map.
            stateWatcher.Clear()

            ' Detaches from the outgoing map, so its later changes no longer reach this control.
            If _map IsNot Nothing Then RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged

            ' The shadowed ClearTemplate also resets Zoom, _mapAboveCurrent and _deviceToAdd.
            ClearTemplate()

            DeviceLayer.UpdateLayout()
            TextLayer.UpdateLayout()
            BackgroundLayer.UpdateLayout()

            _map = valvivioMap

            ' With a Nothing map or empty contents, the whole rebuild and background block below
            ' is skipped, so the layers stay empty and Root keeps its previous background and
            ' size.
            Dim fromDB As Byte() = _map?.Contents

            If _map IsNot Nothing AndAlso fromDB IsNot Nothing Then

                ' Only positive sizes are applied. A new map whose Height is 0 leaves Root at
                ' whatever size it already had.
                If _map.Height > 0 Then
                    Root.Height = _map.Height
                End If

                If _map.Width > 0 Then
                    Root.Width = _map.Width
                End If

                ' After this assignment TemplateName matches _map.Name, so MapNamePropertyChanged
                ' has nothing to copy back.
                TemplateName = _map.Name

                Dim t As SerializableTemplate = Nothing

                ' A deserialization failure is logged and shown, but loading goes on with t left
                ' as Nothing. No items are rebuilt, yet the background image or style below is
                ' still applied and the map is still attached.
                Try
                    Dim mySerializer = New XmlSerializer(GetType(SerializableTemplate))
                    Using myFileStream As New MemoryStream(fromDB)
                        ' Call the Deserialize method and cast to the object type.
                        t = DirectCast(mySerializer.Deserialize(myFileStream), SerializableTemplate)
                    End Using

                Catch ex As Exception
                    Dim message As String = CStr(GetResource("LoadError", Nothing))
                    ErrorManagement.LogError($"Load Error{System.Environment.NewLine}{ex.ToString}{System.Environment.NewLine}{ex.StackTrace}")
                    MessageBox.Show(message, CStr(GetResource("Map", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
                End Try

                If t IsNot Nothing Then

                    ' The background is stored as XAML for a whole InkCanvas, written by
                    ' XamlWriter in Save. It is parsed into a detached canvas whose children and
                    ' strokes are then moved across.
                    Dim serializedBackground As String = t.SerializedBackground

                    Dim stringFreader = New StringReader(serializedBackground)
                    Dim xmlFreader = XmlReader.Create(stringFreader)
                    Dim b As InkCanvas = CType(XamlReader.Load(xmlFreader), InkCanvas)

                    ' The children are copied into a list first. A WPF element can have only one
                    ' visual parent, so each one has to be removed from b before BackgroundLayer
                    ' can take it, and removing items while enumerating b.Children directly would
                    ' invalidate the enumerator.
                    Dim backgroundShapes As New List(Of Object)
                    For Each o In b.Children
                        backgroundShapes.Add(o)
                    Next

                    For Each o In backgroundShapes

                        b.Children.Remove(o)
                        BackgroundLayer.Children.Add(o)

                    Next


                    ' Strokes are not visual children, so they are added to BackgroundLayer
                    ' without being removed from the parsed canvas.
                    For Each o In b.Strokes
                        BackgroundLayer.Strokes.Add(o)
                    Next
                    'add items into texts

                    ' Unpack devices variables

                    Dim listOfACUs As List(Of Panel) = Nothing
                    Dim listOfECUs As List(Of Panel) = Nothing
                    Dim listOfICUs As List(Of Panel) = Nothing

                    ' Panels are split by exact runtime type, because GetType() Is compares types
                    ' exactly and subclasses are not matched. If Site.Panels is Nothing all three
                    ' lists stay Nothing, and every lookup that depends on a panel finds nothing.
                    If Site.Panels IsNot Nothing Then
                        listOfACUs = Site.Panels.ToList.FindAll(Function(exsistingPanel) exsistingPanel.GetType() Is GetType(ACU))
                        listOfECUs = Site.Panels.ToList.FindAll(Function(exsistingPanel) exsistingPanel.GetType() Is GetType(ECU))
                        listOfICUs = Site.Panels.ToList.FindAll(Function(exsistingPanel) exsistingPanel.GetType() Is GetType(ICU))
                    End If

                    ' Each saved item goes one of two ways. Items with a DeviceID that are not
                    ' TemplateImage are resolved against the live site model. All others are
                    ' labels, map links, images or raw shapes.
                    For Each templateItem In t.MapItems

                        ' Image items also carry a DeviceID, which holds the ID of their image
                        ' record (see Save), so they are excluded here by content type and handled
                        ' in the image branch.
                        If templateItem.DeviceID <> Nothing And
                            String.Compare(templateItem.ContentType, GetType(TemplateImage).Name, True) <> 0 Then

                            Dim tempId As Guid = templateItem.DeviceID

                            ' Find Device for Template Item
                            Dim exsistingDevice As Device = Nothing
                            ' Types that live on ACU panels (Door, Reader, AuxiliaryOutput, Input,
                            ' IOCB) are searched here. The listed types each have their own lookup
                            ' in the Else branch.
                            If templateItem.ContentType <> GetType(Floor).Name _
                                    AndAlso templateItem.ContentType <> GetType(Camera).Name _
                                    AndAlso templateItem.ContentType <> GetType(IntrusionPartition).Name _
                                    AndAlso templateItem.ContentType <> GetType(IntrusionZone).Name _
                                    AndAlso templateItem.ContentType <> GetType(EPlexDoor).Name _
                                    AndAlso templateItem.ContentType <> GetType(Gateway).Name _
                                    AndAlso templateItem.ContentType <> GetType(Router).Name Then
                                ' Each ACU is searched for the item's ID in the collection that
                                ' matches its content type. Continue For moves to the next panel
                                ' when that collection is missing, and Exit For stops at the first
                                ' match.
                                If listOfACUs IsNot Nothing Then
                                    For Each p In listOfACUs
                                        Dim a = DirectCast(p, ACU)

                                        Select Case templateItem.ContentType
                                            Case GetType(Door).Name
                                                If a.Doors Is Nothing Then

                                                    Continue For
                                                End If

                                                exsistingDevice = a.Doors.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For

                                            Case GetType(Reader).Name
                                                If a.Readers Is Nothing Then

                                                    Continue For
                                                End If

                                                exsistingDevice = a.Readers.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For
                                            Case GetType(AuxiliaryOutput).Name
                                                If a.AuxiliaryOutputs Is Nothing Then

                                                    Continue For
                                                End If
                                                exsistingDevice = a.AuxiliaryOutputs.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For
                                            Case GetType(Input).Name
                                                If a.Inputs Is Nothing Then

                                                    Continue For
                                                End If
                                                exsistingDevice = a.Inputs.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For

                                            ' An IOCB can sit in either collection, so the panel's
                                            ' inputs are searched before its outputs.
                                            Case GetType(IOCB).Name

                                                If a.IOCBInputs Is Nothing Then

                                                    Continue For
                                                End If
                                                exsistingDevice = a.IOCBInputs.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For
                                                If a.IOCBOutputs Is Nothing Then

                                                    Continue For
                                                End If
                                                exsistingDevice = a.IOCBOutputs.ToList.Find(Function(existingDevice) Object.Equals(existingDevice.ID, tempId))
                                                If exsistingDevice IsNot Nothing Then Exit For
                                        End Select
                                    Next
                                End If
                                ' A Reader not found on any ACU is looked up among ECU readers,
                                ' taking the first reader whose ID matches.
                                If exsistingDevice Is Nothing AndAlso templateItem.ContentType = GetType(Reader).Name AndAlso listOfECUs IsNot Nothing Then
                                    exsistingDevice = (From r In listOfECUs.Cast(Of ECU)().SelectMany(Function(e) e.Readers) Where Object.Equals(r.ID, tempId) Select r).FirstOrDefault
                                End If

                            Else
                                ' For Floor and Camera items, ParentID names the owning bank or
                                ' video device and DeviceID names the child within it. The other
                                ' types here are matched on DeviceID alone.
                                Dim parentID As Guid = templateItem.ParentID
                                Dim itemID As Guid = templateItem.DeviceID
                                If templateItem.ContentType = GetType(EPlexDoor).Name Then

                                    Dim _EPlexDoor As EPlexDoor = Nothing
                                    'EPlexDoor is a conditional exception(International Standard)
                                    If Site.DoorGroups IsNot Nothing Then
                                        ' Every door group's assigned doors are searched, and only
                                        ' doors that are wireless and have a matching ID qualify.
                                        _EPlexDoor = (From dg In Site.DoorGroups Where dg.AssignedDoors IsNot Nothing From e In dg.AssignedDoors Where Object.Equals(e.ID, tempId) AndAlso e.IsWireless Select e).FirstOrDefault

                                    End If

                                    If _EPlexDoor IsNot Nothing Then
                                        exsistingDevice = _EPlexDoor
                                    End If

                                ElseIf templateItem.ContentType = GetType(Floor).Name Then

                                    ' The null-conditional gives Nothing when the site has no
                                    ' banks, so the floor lookup is skipped.
                                    Dim h = Site.Banks?.FirstOrDefault(Function(bk As Bank) Object.Equals(bk.ID, parentID))

                                    If h IsNot Nothing Then
                                        exsistingDevice = h. _
                                            Floors. _
                                            FirstOrDefault(Function(d As Floor) Object.Equals(d.ID, itemID))
                                    End If

                                ElseIf templateItem.ContentType = GetType(Camera).Name Then

                                    Dim vDevice As VideoDevice = Nothing

                                    ' The camera is found in two steps: first its video device by
                                    ' ParentID, then the camera by DeviceID within that device's
                                    ' Cameras.
                                    If Site.VideoDevices IsNot Nothing Then
                                        vDevice = Site.VideoDevices.FirstOrDefault(Function(v As VideoDevice) Object.Equals(v.ID, parentID))
                                    End If

                                    If vDevice IsNot Nothing Then
                                        exsistingDevice = vDevice. _
                                            Cameras. _
                                            FirstOrDefault(Function(c As Camera) Object.Equals(c.ID, itemID))
                                    End If

                                ElseIf templateItem.ContentType = GetType(IntrusionPartition).Name Then
                                    ' Partitions are searched across every ICU in turn, and the
                                    ' first ICU holding a matching ID wins.
                                    If listOfICUs IsNot Nothing Then
                                        For Each p In listOfICUs
                                            Dim i As ICU = DirectCast(p, ICU)

                                            Dim par As IntrusionPartition = i.Partitions.FirstOrDefault(Function(ip) Object.Equals(ip.ID, tempId))

                                            If par IsNot Nothing Then
                                                exsistingDevice = par
                                                Exit For
                                            End If
                                        Next
                                    End If

                                ElseIf templateItem.ContentType = GetType(IntrusionZone).Name Then
                                    ' Zones are searched the same way as partitions, taking the
                                    ' first ICU whose Zones contains the ID.
                                    If listOfICUs IsNot Nothing Then
                                        For Each p In listOfICUs

                                            Dim i As ICU = DirectCast(p, ICU)
                                            Dim z As IntrusionZone = i.Zones.FirstOrDefault(Function(ip) Object.Equals(ip.ID, tempId))

                                            If z IsNot Nothing Then
                                                exsistingDevice = z
                                                Exit For
                                            End If
                                        Next
                                    End If

                                ElseIf templateItem.ContentType = GetType(Gateway).Name Then

                                    Dim g As Gateway = Nothing


                                    ' Gateways come from application settings, not from the site,
                                    ' so a gateway item resolves no matter which site is loaded.
                                    If ApplicationSettings.Gateways IsNot Nothing Then

                                        g = ApplicationSettings.Gateways.FirstOrDefault(Function(x) Object.Equals(x.ID, tempId))

                                    End If

                                    If g IsNot Nothing Then
                                        exsistingDevice = g
                                    End If

                                ElseIf templateItem.ContentType = GetType(Router).Name Then

                                    ' Routers are found by walking every gateway's Routers until
                                    ' one has a matching ID.
                                    If ApplicationSettings.Gateways IsNot Nothing Then

                                        For Each gw In ApplicationSettings.Gateways

                                            Dim r As Router = gw.Routers.FirstOrDefault(Function(x) Object.Equals(x.ID, tempId))
                                            If r IsNot Nothing Then
                                                exsistingDevice = r
                                                Exit For
                                            End If
                                        Next

                                    End If

                                End If

                            End If

                            ' Items whose device can no longer be found are dropped silently. The
                            ' next Save rebuilds items from the layers alone, so those items are
                            ' then gone from the stored map.
                            If exsistingDevice IsNot Nothing Then
                                ' A device-name item is saved with the type name
                                ' DeviceNamePlaceholder as its Content. It comes back as a
                                ' ContentControl that shows the device's current name, so renaming
                                ' a device updates the map text.
                                If templateItem.Content = GetType(DeviceNamePlaceholder).Name Then

                                    Dim newDeviceName As New ContentControl
                                    newDeviceName.Template = templateEditorStyles("AlignmentAwareControl")

                                    newDeviceName.Content = exsistingDevice.Name
                                    newDeviceName.DataContext = New DeviceNamePlaceholder(exsistingDevice)

                                    ' Colors, font, size, alignment, position, rotation and
                                    ' z-order all come from the saved item. Rotation is about the
                                    ' center, at origin (0.5, 0.5).
                                    newDeviceName.Foreground = New SolidColorBrush(templateItem.Foreground)
                                    newDeviceName.Background = New SolidColorBrush(templateItem.Background)

                                    newDeviceName.FontSize = templateItem.FontSize
                                    newDeviceName.FontFamily = templateItem.SelectedFontFamily
                                    newDeviceName.FontStyle = templateItem.SelectedFontStyle
                                    newDeviceName.FontWeight = templateItem.SelectedFontWeight

                                    newDeviceName.Height = templateItem.Height
                                    newDeviceName.Width = templateItem.Width

                                    newDeviceName.HorizontalContentAlignment = templateItem.HorizontalTextAlignment
                                    newDeviceName.VerticalContentAlignment = templateItem.VerticalTextAlignment

                                    InkCanvas.SetLeft(newDeviceName, templateItem.CanvasLocation.X)
                                    InkCanvas.SetTop(newDeviceName, templateItem.CanvasLocation.Y)

                                    newDeviceName.RenderTransformOrigin = New Point(0.5, 0.5)
                                    newDeviceName.RenderTransform = New RotateTransform(templateItem.Rotation)
                                    newDeviceName.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                    DeviceLayer.Children.Add(newDeviceName)
                                Else
                                    ' CreateDeviceStatus picks the status control class from the
                                    ' device's runtime type.
                                    Dim newStatus As AuroraDeviceStatus = CreateDeviceStatus(exsistingDevice)

                                    newStatus.RenderTransformOrigin = New Point(0.5, 0.5)
                                    newStatus.Height = templateItem.Height
                                    newStatus.Width = templateItem.Width

                                    newStatus.RenderTransformOrigin = New Point(0.5, 0.5)

                                    newStatus.RenderTransform = New RotateTransform(templateItem.Rotation)
                                    newStatus.ChangeRotation(templateItem.Rotation)
                                    newStatus.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                    ' Status controls are enabled and refresh on a timer only in
                                    ' the ReadOnly viewer. In the editor they stay inert, so
                                    ' clicks select and move them rather than operate the device.
                                    newStatus.IsEnabled = [ReadOnly]
                                    newStatus.RefreshTimerEnabled = [ReadOnly]


                                    InkCanvas.SetLeft(newStatus, templateItem.CanvasLocation.X)
                                    InkCanvas.SetTop(newStatus, templateItem.CanvasLocation.Y)

                                    newStatus.DataContext = exsistingDevice
                                    DeviceLayer.Children.Add(newStatus)
                                End If

                            End If

                        Else
                            ' Items with no DeviceID, and all image items, are handled by content
                            ' type, compared case-insensitively.
                            If String.Compare(templateItem.ContentType, NameOf(MapLabel), True) = 0 Then

                                ' The label takes the editor's ReadOnly setting and starts outside
                                ' edit mode, showing its saved text.
                                Dim l As New MapLabel
                                l.ReadOnly = Me.ReadOnly
                                Dim content As String = templateItem.Content

                                l.Content = content

                                l.ForegroundColor = templateItem.Foreground
                                l.BackgroundColor = templateItem.Background

                                l.FontSize = templateItem.FontSize
                                l.Height = templateItem.Height
                                l.Width = templateItem.Width
                                l.InEditMode = False

                                InkCanvas.SetLeft(l, templateItem.CanvasLocation.X)
                                InkCanvas.SetTop(l, templateItem.CanvasLocation.Y)

                                l.RenderTransformOrigin = New Point(0.5, 0.5)
                                l.RenderTransform = New RotateTransform(templateItem.Rotation)
                                l.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                TextLayer.Children.Add(l)

                            ElseIf String.Compare(templateItem.ContentType, NameOf(MapLink), True) = 0 Then

                                ' LinkID holds the ID of the target map; the link's visual shape
                                ' is stored as XAML in Content.
                                Dim mapLinkId As Guid = templateItem.LinkID

                                Dim l As New MapLink
                                stringFreader = New StringReader(templateItem.Content)
                                xmlFreader = XmlReader.Create(stringFreader)

                                Dim r As Shape = CType(XamlReader.Load(xmlFreader), Shape)

                                l.Content = r
                                l.Height = templateItem.Height
                                l.Width = templateItem.Width
                                l.RenderTransformOrigin = New Point(0.5, 0.5)
                                l.LinkedMapPlacement = templateItem.LinkedMapPlacement

                                ' A link placed Above is remembered for zoom-out navigation in
                                ' DrillMap. With several, the last one loaded is kept.
                                If l.LinkedMapPlacement = LinkedMapPlacement.Above Then
                                    _mapAboveCurrent = l
                                End If

                                ' The target is looked up among the maps of the loaded map's
                                ' parent site. If no map matches, LinkedMap is Nothing, and
                                ' MapLinkClicked then ignores clicks on this link.
                                l.LinkedMap = DirectCast(_map.Parent, Site).Maps.FirstOrDefault(Function(x As Map) Object.Equals(x.ID, mapLinkId))

                                l.RenderTransform = New RotateTransform(templateItem.Rotation)

                                ' Navigation on click is wired only in the viewer. In the editor,
                                ' clicking a link selects it.
                                If [ReadOnly] Then
                                    AddHandler l.MapLinkClicked, AddressOf MapLinkClicked
                                End If

                                InkCanvas.SetLeft(l, templateItem.CanvasLocation.X)
                                InkCanvas.SetTop(l, templateItem.CanvasLocation.Y)

                                l.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                DeviceLayer.Children.Add(l)
                            ElseIf String.Compare(templateItem.ContentType, GetType(TemplateImage).Name, True) = 0 _
                                    Or String.Compare(templateItem.ContentType, GetType(Image).Name, True) = 0 Then
                                ' For image items, DeviceID holds the ID of an image record in
                                ' Map.Images, written by Save.
                                Dim ti As Guid = templateItem.DeviceID
                                Dim bi As ValvivioImage = Nothing
                                If Map.Images IsNot Nothing Then
                                    bi = Map.Images.FirstOrDefault(Function(x As ValvivioImage) x.ID = ti)
                                End If

                                If bi IsNot Nothing AndAlso bi.Image IsNot Nothing Then
                                    Dim binaryData As Byte() = bi.Image

                                    Dim bmpImage As New BitmapImage
                                    Using ms As New MemoryStream(binaryData)
                                        bmpImage.BeginInit()
                                        bmpImage.StreamSource = ms
                                        ' OnLoad makes EndInit decode the whole image at once, so
                                        ' the MemoryStream can be disposed when the Using block
                                        ' ends; with lazy loading, the bitmap would later read
                                        ' from a closed stream.
                                        bmpImage.CacheOption = BitmapCacheOption.OnLoad
                                        bmpImage.EndInit()
                                    End Using


                                    Dim newImage As New TemplateImage

                                    newImage.Stretch = Stretch.Fill
                                    newImage.Source = bmpImage
                                    newImage.Height = templateItem.Height
                                    newImage.Width = templateItem.Width
                                    ' The extension is stored on the image so that Save can choose
                                    ' the matching encoder when it writes the image back.
                                    newImage.Extension = bi.Extension

                                    InkCanvas.SetLeft(newImage, templateItem.CanvasLocation.X)
                                    InkCanvas.SetTop(newImage, templateItem.CanvasLocation.Y)

                                    newImage.RenderTransformOrigin = New Point(0.5, 0.5)
                                    newImage.RenderTransform = New RotateTransform(templateItem.Rotation)
                                    newImage.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                    ' Images go onto the background layer. Save takes them off
                                    ' again before writing the background XAML and stores them as
                                    ' image records instead.
                                    BackgroundLayer.Children.Add(newImage)

                                End If

                            Else
                                ' Any other content type is read as a XAML Shape, and only its
                                ' z-order is applied here; everything else comes from the XAML. It
                                ' goes onto BackgroundLayer, so the next Save writes it into the
                                ' background XAML instead of as an item.
                                stringFreader = New StringReader(templateItem.Content)
                                xmlFreader = XmlReader.Create(stringFreader)

                                Dim loadedShape As Shape = CType(XamlReader.Load(xmlFreader), Shape)
                                loadedShape.SetValue(System.Windows.Controls.Panel.ZIndexProperty, templateItem.ZIndex)

                                BackgroundLayer.Children.Add(loadedShape)
                            End If

                        End If

                    Next

                End If

                ' The image bytes and extension are kept in TemplateBackground so that Save can
                ' write them back. This method paints them onto Root only in ReadOnly mode.
                Dim bgImage = _map.BackgroundImage
                If bgImage IsNot Nothing Then

                    TemplateBackground = bgImage.Image
                    TemplateBackgroundExtension = bgImage.Extension

                    If [ReadOnly] Then
                        Dim bmpImage As New BitmapImage
                        ' As with item images, OnLoad lets the stream be disposed once EndInit
                        ' returns.
                        Using ms As New MemoryStream(bgImage.Image)
                            bmpImage.BeginInit()
                            bmpImage.StreamSource = ms
                            bmpImage.CacheOption = BitmapCacheOption.OnLoad
                            bmpImage.EndInit()
                        End Using

                        Dim brush As New ImageBrush
                        brush.ImageSource = bmpImage
                        Root.Background = brush
                    End If

                Else
                    ' With no background image, a non-default saved color is used. Otherwise the
                    ' editor shows its editing-space style and the viewer shows no background.
                    If t IsNot Nothing AndAlso t.BackgroundColor <> Nothing Then
                        Root.Background = New SolidColorBrush(t.BackgroundColor)
                    Else
                        If Not [ReadOnly] Then
                            Root.Background = templateEditorStyles("TemplateEditingSpaceBackground")
                        Else
                            Root.Background = Nothing
                        End If

                    End If
                End If
                DeviceLayer.UpdateLayout()
                TextLayer.UpdateLayout()
                BackgroundLayer.UpdateLayout()
            End If

            ' Change tracking is attached to the new map once building has finished. Each path
            ' that replaces or deletes the map detaches it first.
            If _map IsNot Nothing Then
                AddHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged
            End If

            ' The MapLinkLoad storyboard plays on Root for every load, including Load(Nothing).
            Dim effect As Storyboard = CType(Me.FindResource("MapLinkLoad"), Storyboard)
            effect.Begin(Root)

            ' The viewer always starts at scale 1, so DrillMap's zoom thresholds are measured from
            ' a known scale. The editor returns to the zoom in use before the switch.
            If [ReadOnly] Then
                Zoom = 1
            Else
                Zoom = _previousZoom
            End If

            ' Points the view model at this control, now holding the new map.
            VM.Template = Me

            ' Announces the visibility change, which is Visible once a map is assigned and
            ' Collapsed after Load(Nothing).
            RaisePropertyChanged(TemplateVisibilityPropertyChangedEventArgs)

        End If

    End Sub

    ''' <summary>
    ''' Returns True only when the database write succeeds, or when the retry after a concurrency
    ''' conflict succeeds. The canvas is first written into a SerializableTemplate. Background
    ''' images become image records plus items that point to them. The rest of the background layer
    ''' becomes XAML. Device and text layer children become items. The whole template is
    ''' XML-serialized into Contents. The images removed during this work are put back afterwards,
    ''' so the canvas looks the same after saving.
    ''' </summary>
    Public Function Save() As Boolean
        Dim proceed As Boolean = False

        ' Without a database connection the save stops at once and returns False, so Load keeps
        ' the current map.
        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)

            Return proceed
        End If


        ' Permission is checked against the role "Edit-Maps" on the current thread principal.
        If Not TryCast(System.Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Edit-Maps") Then

            Dim caption As String = CStr(GetResource("Map", Nothing))
            Dim message As String = String.Format(GetResource("NoPermissionToEdit", Nothing), caption)

            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
            Return proceed
        End If

        ' With no map loaded, a message is shown and True is returned, so Load and ConfirmExit go
        ' ahead.
        If _map Is Nothing Then
            proceed = True
            MessageBox.Show(CStr(GetResource("TemplateMissing", Nothing)), CStr(GetResource("CardTemplate", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return proceed

        End If

        'Validation
        If String.IsNullOrEmpty(_map.Name) Then
            ' This is thrown, not returned. Load catches it as a save error; ConfirmExit passes it
            ' on to its caller.
            Throw New ArgumentNullException(CStr(GetResource("NameMissing", Nothing)))
        End If

        ' The map's image records and background image are cleared, so each save writes a complete
        ' fresh set taken from what is on the canvas now.
        ClearSelection()
        _map.Images.Clear()
        _map.BackgroundImage = Nothing

        Dim t As New SerializableTemplate
        Dim backgroundBrush As SolidColorBrush = Nothing

        ' Only a solid color background is recorded. Image and style brushes are not stored as a
        ' color.
        If Root.Background.GetType Is GetType(SolidColorBrush) Then
            backgroundBrush = CType(Root.Background, SolidColorBrush)

        End If

        Dim imagesInBackground As New List(Of TemplateImage)

        ' Each TemplateImage becomes an image record plus a TemplateItem carrying that record's
        ' ID, which Load later uses to find the bytes.
        For Each element As Object In BackgroundLayer.Children

            If element.GetType Is GetType(TemplateImage) Then
                Dim i As TemplateImage = CType(element, TemplateImage)
                Dim bmpImage As BitmapImage = TryCast(i.Source, BitmapImage)


                ' Images whose source is a FileStream (a file added from disk) are read back from
                ' the file's path. Images whose source is a MemoryStream (images loaded by Load)
                ' are encoded again from the decoded bitmap.
                If bmpImage IsNot Nothing AndAlso bmpImage.StreamSource IsNot Nothing AndAlso bmpImage.StreamSource.GetType Is GetType(FileStream) Then
                    Using f As New FileStream(CType(bmpImage.StreamSource, FileStream).Name, FileMode.Open, FileAccess.Read, FileShare.Read)
                        ' VB array bounds give the upper index, so f.Length - 1 allocates exactly
                        ' f.Length bytes. A 1000-byte file gives buffer(999), which has 1000
                        ' elements.
                        Dim buffer(f.Length - 1) As Byte
                        f.Read(buffer, 0, f.Length)

                        Dim ki As New ValvivioImage(Me, buffer, ImageType.Background, i.Extension)

                        _map.Images.Add(ki)
                        t.MapItems.Add(New TemplateItem(element, ki.ID))

                    End Using
                ElseIf bmpImage IsNot Nothing AndAlso bmpImage.StreamSource IsNot Nothing AndAlso bmpImage.StreamSource.GetType Is GetType(MemoryStream) Then
                    Using stream As New MemoryStream()
                        Dim encoder As BitmapEncoder

                        ' The encoder follows the stored extension; any extension not listed falls
                        ' back to BMP.
                        Select Case i.Extension
                            Case ImageExtension.bmp
                                encoder = New BmpBitmapEncoder
                            Case ImageExtension.gif
                                encoder = New GifBitmapEncoder
                            Case ImageExtension.jpg, ImageExtension.jpe, ImageExtension.jpeg, ImageExtension.jfif, ImageExtension.jif, ImageExtension.xst
                                encoder = New JpegBitmapEncoder
                            Case ImageExtension.png
                                encoder = New PngBitmapEncoder
                            Case ImageExtension.tiff, ImageExtension.tif
                                encoder = New TiffBitmapEncoder
                            Case Else
                                encoder = New BmpBitmapEncoder
                        End Select

                        encoder.Frames.Add(BitmapFrame.Create(bmpImage))
                        encoder.Save(stream)

                        Dim ki As ValvivioImage = _map.Images.Create(stream.ToArray, ImageType.Background, i.Extension)

                        t.MapItems.Add(New TemplateItem(element, ki.ID))
                    End Using
                End If
                ' Images are collected here and removed in a second loop, because removing
                ' children while enumerating BackgroundLayer.Children would invalidate the
                ' enumerator.
                imagesInBackground.Add(CType(element, TemplateImage))
            End If

        Next

        For Each currentImage As TemplateImage In imagesInBackground
            ' The images are taken off the layer so that XamlWriter below leaves them out. They
            ' are added back after serialization.
            BackgroundLayer.Children.Remove(currentImage)
        Next

        ' The handler is detached while Contents, size and images are written to the map, and
        ' reattached at the end of Save whatever the outcome.
        RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged

        ' The layer is written as XAML with its remaining children and strokes. Load parses this
        ' string back into an InkCanvas.
        Dim backgroundBuffer = XamlWriter.Save(BackgroundLayer)

        Dim mySerializer As New XmlSerializer(GetType(SerializableTemplate))

        If TemplateBackground IsNot Nothing Then
            ' The background image record is built from the bytes kept by Load or by a dropped
            ' file, with the stored extension.
            Dim ki As New ValvivioImage(_map, TemplateBackground, ImageType.Background, TemplateBackgroundExtension.Value)

            _map.BackgroundImage = ki
        End If

        If backgroundBrush IsNot Nothing Then t.BackgroundColor = backgroundBrush.Color
        ' An explicit size is preferred, otherwise the rendered size is used. An unset WPF Height
        ' is NaN, and NaN > 0 is False, so in that case ActualHeight is saved.
        _map.Height = If(Root.Height > 0, Root.Height, Root.ActualHeight)
        _map.Width = If(Root.Width > 0, Root.Width, Root.ActualWidth)

        ' Each device-layer child becomes an item. Any child that TemplateItem cannot convert is
        ' skipped with no message.
        For Each element As Object In DeviceLayer.Children
            Try
                Dim di As New TemplateItem(element)
                t.MapItems.Add(di)
            Catch ex As Exception

            End Try
        Next

        ' Text-layer labels are collected the same way, with failures skipped.
        For Each element As Object In TextLayer.Children
            Try
                Dim di As New TemplateItem(element)
                t.MapItems.Add(di)
            Catch ex As Exception

            End Try
        Next

        ' The whole template is XML-serialized into the map's Contents, the bytes Load
        ' deserializes with the same serializer type.
        t.SerializedBackground = backgroundBuffer
        Using myFileStream As New MemoryStream
            mySerializer.Serialize(myFileStream, t)
            _map.Contents = myFileStream.ToArray
        End Using

        ' A map made by AddNewMap joins the site's collection on its first save.
        If Not Site.Maps.Contains(_map) Then Site.Maps.Add(_map)
        ' The background images removed before serialization are restored, so the canvas looks as
        ' it did before the save.
        For Each currentImage As TemplateImage In imagesInBackground
            BackgroundLayer.Children.Add(currentImage)
        Next

        ' History is cleared before the database write, so it is empty whether or not the write
        ' succeeds.
        stateWatcher.Clear()

        Try
            _map.Save()
            proceed = True
        Catch ex As Security.SecurityException
            Dim caption As String = CStr(GetResource("Map", Nothing))
            Dim message As String = String.Format(GetResource("NoPermissionToEdit", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioConcurrencyException
            Dim caption As String = CStr(GetResource("ConcurrencyExceptionTitle", Nothing))
            Dim message As String = CStr(GetResource("ConcurrencyExceptionMessage", Nothing))

            If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Warning) = MessageBoxResult.No Then
                _map.Refresh(False)
                Load(_map)
            Else
                _map.Refresh(True)
                proceed = Save()
            End If
        Catch ex As ValvivioDatabaseConnectionLostException
            MessageBox.Show(CStr(GetResource("DatabaseConnectionSaveFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As Exception
            Dim message As String = CStr(GetResource("SaveError", Nothing))
            ErrorManagement.LogError($"Save Error{System.Environment.NewLine}{ex.ToString}{System.Environment.NewLine}{ex.StackTrace}")
            MessageBox.Show(message, CStr(GetResource("Map", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

        AddHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged

        Return proceed
    End Function

    ''' <summary>
    ''' The rename is recorded as an undo step on this control's "TemplateName" property, holding
    ''' the old and new names. Nothing is recorded when the name has not changed.
    ''' </summary>
    Friend Sub ChangeMapTemplateName(newName As String)
        If _map IsNot Nothing Then
            Dim oldName As String = _map.Name
            If newName <> oldName Then
                _map.Name = newName
                stateWatcher.Add(Me, Nothing, {"TemplateName"}, New Object() {oldName}, New Object() {newName})
            End If
        End If
    End Sub

    ''' <summary>
    ''' The new map is loaded like any other, so unsaved edits on the current map are prompted for
    ''' first. It joins Site.Maps only when first saved.
    ''' </summary>
    Friend Sub AddNewMap()

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionAddFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        If Not Site Is Nothing Then
            Dim m As New Map(Site)
            Load(m)
        End If

    End Sub

    ''' <summary>
    ''' Copies the map's size onto Root. With no map loaded, both properties read 0, so Root becomes
    ''' 0 by 0.
    ''' </summary>
    Friend Sub SetSizeConstraints()
        Root.Height = MapHeight
        Root.Width = MapWidth

    End Sub

    ''' <summary>
    ''' Root.Height is captured before SetSizeConstraints copies the new value onto it. The undo
    ''' entry holds two mementos, one for MapHeight on this control and one for Root.Height, so a
    ''' single undo restores both. Without a map, nothing happens.
    ''' </summary>
    Friend Sub ChangeHeight(newHeight As Double)
        If _map IsNot Nothing Then
            Dim oldHeight As Double = _map.Height
            Dim oldActualRootHeight = Root.Height

            _map.Height = newHeight

            SetSizeConstraints()
            RaisePropertyChanged(MapHeightPropertyChangedEventArgs)
            stateWatcher.Add(New PropertyStateMomento() {
                             New PropertyStateMomento(Me, Nothing, {NameOf(MapHeight)}, New Object() {oldHeight},
                                                      New Object() {newHeight}),
                             New PropertyStateMomento(Root, Nothing, {NameOf(Height)}, New Object() {oldActualRootHeight},
                                                      New Object() {Root.Height})})
        End If
    End Sub

    ''' <summary>
    ''' Width version of ChangeHeight: MapWidth and Root.Width are recorded as one undo step.
    ''' </summary>
    Friend Sub ChangeWidth(newWidth As Double)
        If _map IsNot Nothing Then
            Dim oldWidth As Double = _map.Width
            Dim oldActualRootWidth = Root.Width

            _map.Width = newWidth

            SetSizeConstraints()
            RaisePropertyChanged(MapWidthPropertyChangedEventArgs)
            stateWatcher.Add(New PropertyStateMomento() {
                             New PropertyStateMomento(Me, Nothing, {NameOf(MapWidth)}, New Object() {oldWidth},
                                                      New Object() {newWidth}),
                             New PropertyStateMomento(Root, Nothing, {NameOf(Width)}, New Object() {oldActualRootWidth},
                                                      New Object() {Root.Width})})
        End If

    End Sub

    ''' <summary>
    ''' When the map's Contents changes while there is no undo history, this handler detaches itself
    ''' from the map. Load, Save and a failed delete attach it again.
    ''' </summary>
    Private Sub TemplatePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        If _map IsNot Nothing AndAlso Not stateWatcher.CanUndo AndAlso e.PropertyName = NameOf(Map.Contents) Then
            RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged
        End If
    End Sub

    ''' <summary>
    ''' Returns False only when the user cancels or the save fails. Yes clears history and saves. No
    ''' clears history and reverts the map. With no unsaved edits, or no map at all, exit goes ahead
    ''' at once. Selection is cleared first, whatever the answer.
    ''' </summary>
    Public Function ConfirmExit() As Boolean
        Dim proceed As Boolean = True
        If _map IsNot Nothing Then
            ClearSelection()

            If stateWatcher.CanUndo Then
                Dim result As MessageBoxResult = MessageBox.Show(CStr(GetResource("SaveChangesQuestion", Nothing)), CStr(GetResource("ConfirmExit", Nothing)), MessageBoxButton.YesNoCancel, MessageBoxImage.Exclamation)
                Select Case result

                    Case MessageBoxResult.Yes
                        Using New WaitCursor()
                            stateWatcher.Clear()
                            proceed = Save()
                        End Using

                    Case MessageBoxResult.No
                        Using New WaitCursor()
                            stateWatcher.Clear()
                            _map.RejectChanges()
                        End Using

                    Case Else
                        proceed = False
                End Select
            Else
                stateWatcher.Clear()
            End If
        End If
        Return proceed
    End Function

    Public Sub Refresh()
        Dim refreshOK As Boolean = True
        If stateWatcher.CanUndo Then
            ' With unsaved edits, only Yes goes ahead, throwing the edits away; No and Cancel both
            ' leave everything unchanged.
            Select Case MessageBox.Show(CStr(GetResource("RefreshOverwriteConfirm", Nothing)), CStr(GetResource("RefreshWarning", Nothing)), MessageBoxButton.YesNoCancel)
                Case MessageBoxResult.Yes
                    refreshOK = True
                    stateWatcher.Clear()

                Case MessageBoxResult.No
                    refreshOK = False

                Case MessageBoxResult.Cancel
                    refreshOK = False
            End Select
        End If

        ' The parent site's map collection is reloaded first, then the map itself.
        If refreshOK AndAlso Map IsNot Nothing Then
            DirectCast(Map.Parent, Site).Maps.Refresh(False)
            Map.Refresh(False)
        End If
    End Sub

    Private Delegate Sub RefreshDelegate(ByVal template As Map)

    ''' <summary>
    ''' Shadows does not override, so this version runs only on calls made through an AuroraMap
    ''' reference; base-class code that calls ClearTemplate runs the base version alone. It adds
    ''' resetting the zoom, the Above link and the pending device.
    ''' </summary>
    Protected Shadows Sub ClearTemplate()
        MyBase.ClearTemplate()
        Zoom = 1
        _mapAboveCurrent = Nothing
        _deviceToAdd = Nothing

    End Sub

#Region "Mouse Events"

    ''' <summary>
    ''' In edit mode, each placement mode creates its element at the click point and stores it in
    ''' _itemBeingResized. During the drag, MouseMove calls ResizeCurrentItem to size it, and
    ''' MouseLeftButtonUp keeps or discards it. BeginDrag runs in every mode, the viewer included,
    ''' so dragging can pan.
    ''' </summary>
    Private Sub Aurora_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        If Not [ReadOnly] Then

            Select Case Mode


                ' The device control starts at 0 by 0, so its size comes entirely from the drag; a
                ' plain click leaves it too small, and mouse up removes it.
                Case EditorMode.DevicePlacement
                    If _deviceToAdd IsNot Nothing Then

                        Dim a As AuroraDeviceStatus = CreateDeviceStatus(_deviceToAdd)
                        a.SetValue(System.Windows.Controls.Panel.ZIndexProperty, 1)
                        a.DataContext = _deviceToAdd
                        _itemBeingResized = a
                        a.Height = 0
                        a.Width = 0

                        InkCanvas.SetLeft(a, e.GetPosition(CurrentInkCanvas).X)
                        InkCanvas.SetTop(a, e.GetPosition(CurrentInkCanvas).Y)

                        CurrentInkCanvas.Children.Add(_itemBeingResized)

                    End If


                Case EditorMode.SquarePlacement
                    Dim a As New Rectangle

                    InkCanvas.SetLeft(a, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(a, e.GetPosition(CurrentInkCanvas).Y)

                    SetShapeAttributes(a)

                    _itemBeingResized = a
                    CurrentInkCanvas.Children.Add(a)

                Case EditorMode.CirclePlacement
                    Dim f As New Ellipse()

                    InkCanvas.SetLeft(f, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(f, e.GetPosition(CurrentInkCanvas).Y)

                    SetShapeAttributes(f)

                    _itemBeingResized = f
                    CurrentInkCanvas.Children.Add(f)

                Case EditorMode.TrianglePlacement

                    ' Vertices in a unit box, bottom right, top middle and bottom left, make a
                    ' triangle pointing up.
                    Dim newPC As New PointCollection
                    newPC.Add(New Point(1, 1))
                    newPC.Add(New Point(0.5, 0))
                    newPC.Add(New Point(0, 1))

                    Dim t As New Shapes.Polygon
                    t.Points = newPC

                    InkCanvas.SetLeft(t, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(t, e.GetPosition(CurrentInkCanvas).Y)

                    SetShapeAttributes(t)

                    _itemBeingResized = t
                    CurrentInkCanvas.Children.Add(t)

                Case EditorMode.LineMode

                    Dim s As New StylusPointCollection

                    Dim pos = e.GetPosition(CurrentInkCanvas)

                    ' Snapping rounds each coordinate to the nearest grid multiple. With an
                    ' interval of 10, 23.6 becomes 20 and 27 becomes 30. Math.Round rounds halves
                    ' to even, so 25 gives 2.5, which rounds to 2, giving 20.
                    If Not SnapToGrid Then
                        s.Add(New StylusPoint(pos.X, pos.Y))
                    Else
                        Dim x = Math.Round(pos.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                        Dim y = Math.Round(pos.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                        s.Add(New StylusPoint(x, y))

                    End If

                    ' A new stroke is started and recorded at once as a created item for undo.
                    ' MouseMove then extends it.
                    st = New Stroke(s)

                    st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone
                    st.DrawingAttributes.Color = Color1
                    CurrentInkCanvas.Strokes.Add(st)
                    stateWatcher.Add(st, CurrentInkCanvas, {"Created"}, Nothing, Nothing)

                Case EditorMode.ContinuousLine
                    'continue existing line
                    If st Is Nothing Then

                        Dim s As New StylusPointCollection

                        Dim pos = e.GetPosition(CurrentInkCanvas)

                        If Not SnapToGrid Then
                            s.Add(New StylusPoint(pos.X, pos.Y))
                        Else
                            Dim x = Math.Round(pos.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                            Dim y = Math.Round(pos.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                            s.Add(New StylusPoint(x, y))

                        End If

                        st = New Stroke(s)

                        st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone
                        st.DrawingAttributes.Color = Color1
                        CurrentInkCanvas.Strokes.Add(st)
                    End If


                ' The InkCanvas draws freehand strokes itself; the finished stroke is recorded on
                ' mouse up.
                Case EditorMode.Pencil

                ' A new label opens in edit mode with the current colors and font, ready for
                ' typing.
                Case EditorMode.LabelPlacement
                    Dim a As New MapLabel

                    a.ReadOnly = False
                    a.InEditMode = True

                    InkCanvas.SetLeft(a, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(a, e.GetPosition(CurrentInkCanvas).Y)

                    a.ForegroundColor = Color1
                    a.BackgroundColor = Color2
                    a.FontSize = SelectedFontSize
                    a.FontFamily = SelectedFontFamily

                    _itemBeingResized = a
                    CurrentInkCanvas.Children.Add(a)


                ' The link starts as a rectangle in the current colors; its target map is chosen
                ' in a dialog on mouse up.
                Case EditorMode.MapLinkPlacement

                    Dim a As New MapLink

                    Dim r As New Rectangle()
                    SetShapeAttributes(r)
                    a.Content = r
                    a.RenderTransformOrigin = New Point(0.5, 0.5)

                    InkCanvas.SetLeft(a, e.GetPosition(CurrentInkCanvas).X)
                    InkCanvas.SetTop(a, e.GetPosition(CurrentInkCanvas).Y)

                    a.FillColor = Color2
                    a.OutlineColor = Color1
                    a.ForegroundColor = Color1
                    a.LineThickness = LineThickness

                    _itemBeingResized = a
                    CurrentInkCanvas.Children.Add(a)

            End Select


        End If
        BeginDrag()

    End Sub

    ''' <summary>
    ''' While dragging with the left button down, an element being created or a line stroke is
    ''' resized. Otherwise the view pans, provided the scroll viewer has any extent. When panning,
    ''' the offsets are reduced by the pointer's movement: moving 30 units right lowers
    ''' HorizontalOffset by 30, so the map follows the pointer.
    ''' </summary>
    Private Sub AuroraMap_MouseMove(sender As Object, e As MouseEventArgs) Handles Me.MouseMove

        If _draggingMode And e.MouseDevice.LeftButton = MouseButtonState.Pressed Then
            If _itemBeingResized IsNot Nothing Or (Mode = EditorMode.LineMode) Or (Mode = EditorMode.ContinuousLine) Then

                ResizeCurrentItem()


            ElseIf MapScrollViewer.ExtentHeight > 0 Or MapScrollViewer.ExtentWidth > 0 Then
                'pan map
                Dim mousePosition As Point = Mouse.GetPosition(CurrentInkCanvas)

                'Get the distance the mouse moved.
                Dim delta As Vector = Point.Subtract(mousePosition, _mouseStart)

                ' Scroll to the new position.
                Dim horizontalScroll As Double = MapScrollViewer.HorizontalOffset - delta.X
                Dim verticalScroll As Double = MapScrollViewer.VerticalOffset - delta.Y

                MapScrollViewer.ScrollToHorizontalOffset(horizontalScroll)
                MapScrollViewer.ScrollToVerticalOffset(verticalScroll)

            End If

        End If

    End Sub

    ''' <summary>
    ''' Dragging stops in every mode. In the editor, each placement mode decides whether its new
    ''' element stays, records an undo step for it, and resets the placement state.
    ''' </summary>
    Private Sub AuroraMap_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)

        Dim CreatingMapLink As Boolean

        _draggingMode = False

        If Not [ReadOnly] Then

            Select Case Mode

                Case EditorMode.DevicePlacement, EditorMode.SquarePlacement, EditorMode.CirclePlacement, EditorMode.TrianglePlacement, EditorMode.LabelPlacement, EditorMode.MapLinkPlacement

                    ' An element is kept only when it is more than 2 units in both dimensions. A
                    ' plain click leaves a device at 0 by 0, so it is removed.
                    If _itemBeingResized IsNot Nothing AndAlso (_itemBeingResized.Height > 2 And _itemBeingResized.Width > 2) Then

                        InkCanvas.SetLeft(_itemBeingResized, InkCanvas.GetLeft(_itemBeingResized))
                        InkCanvas.SetTop(_itemBeingResized, InkCanvas.GetTop(_itemBeingResized))

                        If Mode = EditorMode.MapLinkPlacement Then
                            ' The dialog lists the parent site's maps and is told whether an Above
                            ' link already exists. Cancelling, or choosing no map, removes the new
                            ' link.
                            Dim mapSelection As New MapSelectionViewModel(_map.Parent.Maps, _mapAboveCurrent IsNot Nothing)
                            Dim d As New ValvivioDialogWindow()
                            d.DataContext = mapSelection
                            d.Title = CStr(GetResource("Maps", Nothing))
                            d.Style = templateEditorStyles("AttachMapLinkDialogStyle")

                            d.ShowDialog()


                            If mapSelection.WasCancelled = False And mapSelection.MapChoice IsNot Nothing Then
                                CType(_itemBeingResized, MapLink).LinkedMap = mapSelection.MapChoice
                                CType(_itemBeingResized, MapLink).LinkedMapPlacement = mapSelection.LinkedMapPlacementChoice

                                ' A new Above link replaces the one DrillMap uses for zooming out.
                                If mapSelection.LinkedMapPlacementChoice = LinkedMapPlacement.Above Then
                                    _mapAboveCurrent = _itemBeingResized
                                End If
                                CreatingMapLink = True
                            Else
                                CurrentInkCanvas.Children.Remove(_itemBeingResized)
                                _itemBeingResized = Nothing
                            End If
                        End If

                        ' The new element is selected unless it is a map link whose dialog was
                        ' cancelled.
                        If Mode <> EditorMode.MapLinkPlacement Or (Mode = EditorMode.MapLinkPlacement And CreatingMapLink) Then
                            SelectElement(_itemBeingResized)
                        End If

                    Else
                        CurrentInkCanvas.Children.Remove(_itemBeingResized)
                        _itemBeingResized = Nothing
                    End If

                    ' Creation is recorded for undo only if the element survived the size and
                    ' dialog checks.
                    If _itemBeingResized IsNot Nothing Then
                        stateWatcher.Add(_itemBeingResized, CurrentInkCanvas, {"Created"}, Nothing, Nothing) 'add shape creation to state watcher
                    End If
                    _itemBeingResized = Nothing
                    _deviceToAdd = Nothing
                Case EditorMode.LineMode
                    _continuousLineCount = 1


                Case EditorMode.ContinuousLine

                    _continuousLineCount += 1

                ' The stroke just drawn is the last one in the collection, so that stroke is
                ' recorded as created.
                Case EditorMode.Pencil
                    If CurrentInkCanvas.Strokes.Count > 0 Then
                        stateWatcher.Add(CurrentInkCanvas.Strokes(CurrentInkCanvas.Strokes.Count - 1), CurrentInkCanvas, {"Created"}, Nothing, Nothing)
                    End If

                ' Once a selection shows manipulators, the canvas leaves Select mode, so further
                ' drags act on the manipulators instead of starting a new selection.
                Case EditorMode.SelectDevices, EditorMode.SelectBackground, EditorMode.SelectTextElements
                    If CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Select And MainpulatorsContainer.Children.Count > 0 Then
                        CurrentInkCanvas.EditingMode = InkCanvasEditingMode.None
                    End If

            End Select

        End If

    End Sub

    ''' <summary>
    ''' The copy cursor is shown only for device drags in "deviceFormat"; the file drops handled in
    ''' Drop are not flagged here.
    ''' </summary>
    Private Sub AuroraMap_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        If e.Data.GetDataPresent("deviceFormat") Then
            e.Effects = DragDropEffects.All
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub


    ''' <summary>
    ''' Dropping a device adds a name control at the drop point and a status control just below it.
    ''' Both are selected together and each gets its own undo record. Dropping an image file
    ''' replaces the template background.
    ''' </summary>
    Private Sub AuroraMap_Drop(sender As Object, e As DragEventArgs) Handles Me.Drop

        If e.Data.GetDataPresent("deviceFormat") Then
            ClearSelection()

            Dim d As Device = TryCast(e.Data.GetData("deviceFormat"), Device)

            If d IsNot Nothing Then
                Dim p As Point = e.GetPosition(CurrentInkCanvas)

                Dim newStatus As AuroraDeviceStatus = CreateDeviceStatus(d)

                Dim newDeviceName As New ContentControl
                newDeviceName.Template = templateEditorStyles("AlignmentAwareControl")
                Dim newPlaceHolder As New DeviceNamePlaceholder(d)

                newDeviceName.SetValue(System.Windows.Controls.Panel.ZIndexProperty, 1)

                newDeviceName.DataContext = newPlaceHolder
                newDeviceName.Content = newPlaceHolder.DeviceName
                newDeviceName.RenderTransformOrigin = New Point(0.5, 0.5)
                ' Both new controls are disabled, since in the editor they are only placed and
                ' moved.
                newDeviceName.IsEnabled = False
                'add new labels etc to a default font

                newDeviceName.FontSize = SelectedFontSize
                newDeviceName.Foreground = New SolidColorBrush(Color1)
                newDeviceName.Background = New SolidColorBrush(Color2)
                ' A new FontFamily is made from the selected family's Source, so the control does
                ' not share the selected instance.
                newDeviceName.FontFamily = New FontFamily(SelectedFontFamily.Source)
                newDeviceName.FontStyle = SelectedFontStyle
                newDeviceName.FontWeight = SelectedFontWeight

                newStatus.SetValue(System.Windows.Controls.Panel.ZIndexProperty, 1)


                newStatus.DataContext = d
                ' The status control takes the size and angle last used for a device, so repeated
                ' drops look alike.
                newStatus.Height = _previousDeviceHeight
                newStatus.Width = _previousDeviceWidth
                newStatus.RenderTransformOrigin = New Point(0.5, 0.5)
                newStatus.RenderTransform = New RotateTransform(_previousDeviceAngle)

                newStatus.IsEnabled = False

                newStatus.RefreshTimerEnabled = True

                CurrentInkCanvas.Children.Add(newDeviceName)
                InkCanvas.SetLeft(newDeviceName, p.X)
                InkCanvas.SetTop(newDeviceName, p.Y)

                CurrentInkCanvas.Children.Add(newStatus)
                InkCanvas.SetLeft(newStatus, p.X)
                ' The status control is offset by this control's own FontSize, not by
                ' SelectedFontSize. With a drop at Y 100 and FontSize 12, its top is at 112.
                InkCanvas.SetTop(newStatus, p.Y + FontSize)

                ' Switching to SelectDevices lets the newly selected pair be moved at once.
                Mode = EditorMode.SelectDevices
                SelectElements(New List(Of UIElement)({newDeviceName, newStatus}))
                stateWatcher.Add(newDeviceName, CurrentInkCanvas, {"Created"}, Nothing, Nothing) 'add shape creation to state watcher
                stateWatcher.Add(newStatus, CurrentInkCanvas, {"Created"}, Nothing, Nothing) 'add shape creation to state watcher
            End If
        ElseIf CType(e.Data, DataObject).ContainsFileDropList Then
            Dim li = CType(e.Data, DataObject).GetFileDropList

            ' Only the last path in the drop list is used; the other files are ignored.
            Dim fileName = DirectCast(li(li.Count - 1), String)
            Dim imageRegex = New Regex("^.*\.(jpg|jpeg|jpe|bmp|gif|png|tif|tiff|hpd|jxr|wdp)$", RegexOptions.IgnoreCase)

            If imageRegex.IsMatch(fileName) Then
                Using f As New IO.FileStream(fileName, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
                    Dim buffer(f.Length - 1) As Byte
                    f.Read(buffer, 0, f.Length)

                    ' The extension loses its leading dot and is lowercased, so ".PNG" becomes
                    ' "png" and is then parsed case-insensitively into ImageExtension. If parsing
                    ' fails, imageFormat keeps the enum's default value.
                    Dim t = (System.IO.Path.GetExtension(fileName).ToLower()).Substring(1, System.IO.Path.GetExtension(fileName).Length - 1)
                    Dim imageFormat As ImageExtension
                    [Enum].TryParse(t, True, imageFormat)

                    ChangeTemplateBackground(buffer, imageFormat)
                End Using
            End If

        End If

        ' The drop is marked handled, so it does not bubble any further.
        e.Handled = True
    End Sub

#End Region

    ''' <summary>
    ''' The status control class is chosen by the device's exact runtime type. Any type not listed
    ''' returns Nothing. An IOCB gets an input or output control from the first qualifying ACU whose
    ''' IOCBInputs or IOCBOutputs contains it; if no ACU qualifies, Nothing is returned.
    ''' </summary>
    Private Function CreateDeviceStatus(device As Device) As AuroraDeviceStatus
        Dim t = device.GetType()

        Dim a As AuroraDeviceStatus = Nothing

        Select Case t
            Case GetType(Door)

                a = New DoorStatus

            Case GetType(EPlexDoor)

                a = New EPlexDoorStatus

            Case GetType(Reader)

                a = New ReaderStatus

            Case GetType(Input)

                a = New InputStatus

            Case GetType(AuxiliaryOutput)

                a = New AuxiliaryOutputStatus

            Case GetType(Floor)

                a = New FloorStatus

            Case GetType(Camera)

                a = New CameraStatus

            Case GetType(IOCB)

                'iocb status moves between inputs and outputs depending on the networking mode of the parent panel
                'the iocb is an input if parent panel is configured to put them on an input network
                'and an output otherwise

                Dim listOfACUs As List(Of Panel) = Site.Panels.ToList.FindAll(Function(x) x.GetType() Is GetType(ACU))
                For Each acup As Panel In listOfACUs
                    Dim panelAcu As ACU = CType(acup, ACU)

                    ' ACUs of the four listed panel types are left out of the IOCB search.
                    If panelAcu.PanelType <> Enums.PanelType.Microglobal AndAlso panelAcu.PanelType <> Enums.PanelType.Infiniti1 AndAlso
                        panelAcu.PanelType <> Enums.PanelType.Infiniti1Qty12 AndAlso panelAcu.PanelType <> Enums.PanelType.Unknown Then
                        If panelAcu.IOCBInputs.Contains(CType(device, IOCB)) Then

                            a = New IOCBInputStatus
                            Exit For
                        ElseIf panelAcu.IOCBOutputs.Contains(CType(device, IOCB)) Then

                            a = New IOCBOutputStatus
                            Exit For
                        End If
                    End If

                Next

            Case GetType(IntrusionPartition)

                a = New PartitionStatus

            Case GetType(IntrusionZone)

                a = New ZoneStatus

            Case GetType(Gateway), GetType(Router)

                a = New GatewayStatus
        End Select

        Return a
    End Function

    ''' <summary>
    ''' Compared by reference, so only deleting the link actually held as the Above link clears it.
    ''' </summary>
    Private Sub LinkDeleted(sender As Object, e As MapLinkDeleteEventArgs) Handles Me.MapLinkDeleted
        If Object.ReferenceEquals(_mapAboveCurrent, e.MapLink) Then
            _mapAboveCurrent = Nothing
        End If

    End Sub

#Region "Internal Map Links"

    ''' <summary>
    ''' Raised only in the viewer (see Load). Links without a target are ignored.
    ''' </summary>
    Private Sub MapLinkClicked(ByVal sender As MapLink, e As EventArgs)
        If sender.LinkedMap IsNot Nothing Then Load(sender.LinkedMap)
    End Sub

    ''' <summary>
    ''' The unload storyboard starts and Load follows at once, starting MapLinkLoad on the same
    ''' Root. Nothing happens when DrillMap finds no target.
    ''' </summary>
    Private Sub MapZoomedIn(sender As Object, e As ZoomEventArgs)
        Dim newMap As Map = DrillMap(e.ZoomedIn)
        If newMap IsNot Nothing Then
            Dim unloadStoryboard As Storyboard = CType(FindResource("MapLinkUnload"), Storyboard)
            unloadStoryboard.Begin(Root)
            Load(newMap)
        End If

    End Sub

    ''' <summary>
    ''' Navigation happens only in the viewer. Zooming in leads to the single Below link in view
    ''' once ScaleX * 100 reaches ZoomThreshold; with 0 links, or 2 or more, there is no target.
    ''' Zooming out leads to the Above link's target once the map, scaled up by one more
    ''' magnification step, still fits the viewport in both directions. For example, a height of
    ''' 1000 at ScaleY 0.3 with _zoomMagnification 0.1 gives 300 + 100 = 400, which fits a 500
    ''' viewport.
    ''' </summary>
    Private Function DrillMap(zoomedIn As Boolean) As Map
        Dim returnMap As Map = Nothing
        Dim count As Integer

        If [ReadOnly] Then
            If zoomedIn And MapRootScaleTransform.ScaleX * 100 >= ZoomThreshold Then

                For Each device As Object In DeviceLayer.Children

                    If device.GetType Is GetType(MapLink) Then
                        Dim mapLink As MapLink = CType(device, MapLink)
                        If mapLink.LinkedMapPlacement = LinkedMapPlacement.Below AndAlso
                            IsInView(mapLink) Then
                            count += 1
                            returnMap = mapLink.LinkedMap
                        End If
                    End If
                Next

                ' The zoom-in choice is made only when exactly one link is in view, so it is never
                ' ambiguous.
                If count <> 1 Then
                    returnMap = Nothing
                End If

            ElseIf Root.ActualHeight * MapRootScaleTransform.ScaleY + Root.ActualHeight * _zoomMagnification < MapScrollViewer.ViewportHeight And
                    Root.ActualWidth * MapRootScaleTransform.ScaleX + Root.ActualWidth * _zoomMagnification < MapScrollViewer.ViewportWidth And
                    Not zoomedIn And Not _mapAboveCurrent Is Nothing Then
                returnMap = _mapAboveCurrent.LinkedMap

            End If

        End If

        Return returnMap
    End Function

    ''' <summary>
    ''' The viewport and the link are both mapped into this control's coordinates and tested for
    ''' overlap, so a link that is only partly visible still counts. The parameter is Object, so the
    ''' member calls on mlink are resolved at run time.
    ''' </summary>
    Private Function IsInView(ByVal mlink As Object) As Boolean
        Dim generalTransform1 As GeneralTransform = MapScrollViewer.TransformToVisual(Me)
        Dim generalTransform2 As GeneralTransform = mlink.TransformToVisual(Me)

        Dim viewport As Rect = generalTransform1.TransformBounds(New Rect With {.X = 0, .Y = 0, .Width = MapScrollViewer.ViewportWidth, .Height = MapScrollViewer.ViewportHeight})
        Dim mLinkRect As Rect = generalTransform2.TransformBounds(New Rect With {.X = 0, .Y = 0, .Width = mlink.ActualWidth, .Height = mlink.ActualHeight})

        Return viewport.IntersectsWith(mLinkRect)
    End Function

    ''' <summary>
    ''' Copies a changed, non-empty TemplateName onto the map. An empty name is never copied, so the
    ''' map keeps its last name. No undo step is recorded here, unlike ChangeMapTemplateName.
    ''' </summary>
    Private Sub MapNamePropertyChanged(map As AuroraMap)
        Dim m As AuroraMap = map

        If Not String.IsNullOrEmpty(m.TemplateName) AndAlso m._map.Name <> m.TemplateName Then
            m._map.Name = m.TemplateName
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Steps the zoom up using the base template's increment.
    ''' </summary>
    Private Sub ZoomIn_Click(sender As Object, e As RoutedEventArgs)
        IncreaseZoom()
    End Sub

    ''' <summary>
    ''' Steps the zoom down; in the viewer this can lead DrillMap to the Above link.
    ''' </summary>
    Private Sub ZoomOut_Click(sender As Object, e As RoutedEventArgs)
        DecreaseZoom()
    End Sub

    ''' <summary>
    ''' Deleting needs a database connection, edit mode, a loaded map and confirmation; the prompt
    ''' defaults to No. Security and lost-connection errors are shown, and other exceptions reach
    ''' the caller.
    ''' </summary>
    Private Sub DeleteActiveMap_Click(sender As Object, e As RoutedEventArgs)

        If Not DatabaseState.CanConnect Then
            MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
            Return
        End If

        Try
            If Not [ReadOnly] Then

                If _map IsNot Nothing Then

                    Dim caption As String = CStr(GetResource("ActiveMap", Nothing))
                    Dim message As String = String.Format(GetResource("ConfirmMapDeletion", Nothing), Map.Name)
                    If MessageBox.Show(message, caption, MessageBoxButton.YesNo, MessageBoxImage.Exclamation, MessageBoxResult.No) =
                    MessageBoxResult.Yes Then


                        ' The handler is detached during the delete. If the delete succeeds,
                        ' Load(Nothing) empties the editor. If it fails, the handler is attached
                        ' again and the map stays loaded.
                        RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged

                        If DirectCast(_map.Parent, Site).Maps.Delete(_map) Then
                            Load(Nothing)
                        Else
                            AddHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged
                        End If

                    End If
                End If

            End If
        Catch ex As Security.SecurityException
            Dim caption As String = CStr(GetResource("Map", Nothing))
            Dim message As String = String.Format(GetResource("NoPermissionToDelete", Nothing), caption)
            MessageBox.Show(message, caption, MessageBoxButton.OK, MessageBoxImage.Error)
        Catch ex As ValvivioDatabaseConnectionLostException

            MessageBox.Show(CStr(GetResource("DatabaseConnectionDeleteFail", Nothing)), CStr(GetResource("DatabaseConnectionLost", Nothing)), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try

    End Sub

    ''' <summary>
    ''' Runs the same confirm-and-reload as Refresh.
    ''' </summary>
    Private Sub RefreshMap_Click(sender As Object, e As RoutedEventArgs)
        Refresh()
    End Sub


    ''' <summary>
    ''' Detaches the handlers attached in the constructor and in Load, and disposes the view model.
    ''' The constructor does not run again, so the zoom and name handlers stay detached if this
    ''' control is loaded again later.
    ''' </summary>
    Private Sub AuroraMap_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded
        RemoveHandler TemplateZoomedIn, AddressOf MapZoomedIn
        If _map IsNot Nothing Then RemoveHandler _map.PropertyChanged, AddressOf TemplatePropertyChanged
        RemoveHandler NameChange, AddressOf MapNamePropertyChanged

        VM.Dispose()
        GC.Collect()

    End Sub

End Class
