' Provides the base WPF editing surface that derived template editors build on, working with three
' stacked InkCanvas layers (background, text and an optional device layer), an overlay Canvas of
' PlaceableMapItem manipulators, a ScaleTransform and a ScrollViewer, all handed in through
' Initalize before anything else may touch them. Only the current layer is hit-testable; switching
' Mode or EditorLayer first resets the old layer, which commits the pending selection, then picks
' a new layer and editing mode. When the ink canvas selection changes, each selected element or
' stroke is wrapped in a manipulator and its state is snapshotted; ClearSelection later compares
' those snapshots with the live values and pushes one undo entry to the StateManager. Formatting
' dependency properties (colours, thickness, fonts, alignment) are pushed onto whatever is
' currently wrapped, and RestoreState replays recorded PropertyStateMomento values for undo and
' redo, partly by reflection.
Imports Telerik.Windows.Controls.ImageEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Documents
Imports System.Windows.Ink
Imports System.Windows.Media.Imaging
Imports System.Windows.Controls.Primitives
Imports Telerik.Windows.Controls
Imports System.Reflection
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Controls.InkCanvasSelectionEditingEventArgs
Imports System.Windows.Shapes
Imports System.Windows.Media


''' <summary>
''' Defines an abstract base class that forms the template which all editing classes should derive from.
''' </summary>
Public MustInherit Class AuroraTemplate

    Inherits UserControl


    Implements INotifyPropertyChanged

#Region " Dependancey Properties "
    ''' <summary>
    ''' Determines whether the template can be modified or not
    ''' </summary>
    Public Shared ReadOnly ReadOnlyProperty As DependencyProperty = DependencyProperty.Register("ReadOnly", GetType(Boolean), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(False, AddressOf ReadOnlyPropertyChanged))

    ''' <summary>
    ''' Font family for text items; its change callback copies the new value onto every selected
    ''' MapLabel or plain ContentControl. The Arial default matches the FontFamily that Initalize
    ''' assigns to the control itself.
    ''' </summary>
    Public Shared ReadOnly SelectedFontFamilyProperty As DependencyProperty = DependencyProperty.Register("SelectedFontFamily", GetType(System.Windows.Media.FontFamily), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(New System.Windows.Media.FontFamily("Arial"), AddressOf OnFontFamilyPropertyChanged))

    ''' <summary>
    ''' Font weight for selected text items, applied through ConfigureSelecetdItemsFontWeight
    ''' whenever the value actually changes.
    ''' </summary>
    Public Shared ReadOnly SelectedFontWeightProperty As DependencyProperty = DependencyProperty.Register("SelectedFontWeight", GetType(System.Windows.FontWeight), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(FontWeights.Normal, AddressOf OnFontWeightPropertyChanged))

    ''' <summary>
    ''' Font style for selected text items, applied through ConfigureSelecetdItemsFontStyle whenever
    ''' the value actually changes.
    ''' </summary>
    Public Shared ReadOnly SelectedFontStyleProperty As DependencyProperty = DependencyProperty.Register("SelectedFontStyle", GetType(System.Windows.FontStyle), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(FontStyles.Normal, AddressOf OnFontStylePropertyChanged))

    ''' <summary>
    ''' Font size in device-independent units; the 12.0 default matches Me.FontSize set in
    ''' Initalize. A change also resizes the manipulator of each selected ContentControl to the
    ''' control's new measured size.
    ''' </summary>
    Public Shared ReadOnly SelectedFontSizeProperty As DependencyProperty = DependencyProperty.Register("SelectedFontSize", GetType(Double), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(12.0, AddressOf OnFontSizePropertyChanged))


    ''' <summary>
    ''' Secondary (fill/background) colour, transparent by default. It shares
    ''' ConfigureDrawingAttributes with Color1 and LineThickness, so a change here also rebuilds the
    ''' background layer's default drawing attributes.
    ''' </summary>
    Public Shared ReadOnly Color2Property As DependencyProperty = DependencyProperty.Register("Color2", GetType(Color), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(Colors.Transparent, AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Primary colour, used for ink, shape outlines and text foregrounds; the default is fully
    ''' opaque, with alpha 255.
    ''' </summary>
    Public Shared ReadOnly Color1Property As DependencyProperty = DependencyProperty.Register("Color1", GetType(Color), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(System.Windows.Media.Color.FromArgb(255, 40, 130, 190), AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Pen thickness, used as both the height and the width of the rectangular stylus tip and as
    ''' the stroke thickness of shapes and map links.
    ''' </summary>
    Public Shared ReadOnly LineThicknessProperty As DependencyProperty = DependencyProperty.Register("LineThickness", GetType(Double), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(3.0, AddressOf ConfigureDrawingAttributes))

    ''' <summary>
    ''' Expresses the horizontal alignment of any text elements in the current template.
    ''' </summary>
    Public Shared ReadOnly HorizontalTextAlignmentProperty As DependencyProperty = DependencyProperty.Register("HorizontalTextAlignment", GetType(HorizontalAlignment), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(HorizontalAlignment.Left, AddressOf HorizontalTextAlignmentPropertyChanged))

    ''' <summary>
    ''' Static change callback for HorizontalTextAlignment. TryCast lets any sender that is not an
    ''' AuroraTemplate be ignored, and the boxed NewValue is converted implicitly to the enum
    ''' parameter.
    ''' </summary>
    Private Shared Sub HorizontalTextAlignmentPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = TryCast(sender, AuroraTemplate)

        If Not (curTemplate Is Nothing) Then curTemplate.ChangeTextHorizontalAlignment(e.NewValue)

    End Sub

    ''' <summary>
    ''' Applies the alignment only to items currently wrapped by manipulators. The type test is
    ''' exact, so only a plain ContentControl or a MapLabel qualifies; subclasses of ContentControl
    ''' other than MapLabel are left alone. A manipulator whose SelectedItem is Nothing falls back
    ''' to its SelectedMapLabel. With no selection the loop does nothing.
    ''' </summary>
    Private Sub ChangeTextHorizontalAlignment(halign As System.Windows.HorizontalAlignment)

        ' The For Each casts every child to PlaceableMapItem; in this class only
        ' Template_SelectionChanged adds children to this container, and it adds only
        ' PlaceableMapItem instances.
        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedItem Is Nothing Then
                If pMapItem.SelectedItem.GetType Is GetType(System.Windows.Controls.ContentControl) OrElse pMapItem.SelectedItem.GetType Is GetType(MapLabel) Then

                    CType(pMapItem.SelectedItem, System.Windows.Controls.ContentControl).HorizontalContentAlignment = halign

                End If


            ElseIf Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.HorizontalContentAlignment = halign

            End If


        Next

    End Sub


    ''' <summary>
    ''' Expresses the vertical alignment of any text elements in the current template.
    ''' </summary>
    Public Shared ReadOnly VerticalTextAlignmentProperty As DependencyProperty = DependencyProperty.Register("VerticalTextAlignment", GetType(VerticalAlignment), GetType(AuroraTemplate), New  _
                                                                                                               UIPropertyMetadata(VerticalAlignment.Top, AddressOf VerticalTextAlignmentPropertyChanged))

    ''' <summary>
    ''' Static change callback for VerticalTextAlignment; it mirrors the horizontal one and ignores
    ''' senders that are not templates.
    ''' </summary>
    Private Shared Sub VerticalTextAlignmentPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = TryCast(sender, AuroraTemplate)

        If Not (curTemplate Is Nothing) Then curTemplate.ChangeTextVerticalAlignment(e.NewValue)

    End Sub

    ''' <summary>
    ''' Vertical counterpart of ChangeTextHorizontalAlignment, with the same exact-type rule and the
    ''' same SelectedMapLabel fallback when a manipulator has no SelectedItem.
    ''' </summary>
    Private Sub ChangeTextVerticalAlignment(valign As System.Windows.VerticalAlignment)

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedItem Is Nothing Then

                If pMapItem.SelectedItem.GetType Is GetType(System.Windows.Controls.ContentControl) OrElse pMapItem.SelectedItem.GetType Is GetType(MapLabel) Then

                    CType(pMapItem.SelectedItem, System.Windows.Controls.ContentControl).VerticalContentAlignment = valign

                End If

            ElseIf Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.VerticalContentAlignment = valign
            End If

        Next

    End Sub

    ''' <summary>
    ''' Expresses the unique name of the current template given by the user
    ''' </summary>
    Public Shared ReadOnly TemplateNameProperty As DependencyProperty = DependencyProperty.Register("TemplateName", GetType(String), GetType(AuroraTemplate), New UIPropertyMetadata(""))

    ''' <summary>
    ''' Expresses the current template editing mode, thus defining the current template editing state.
    ''' </summary>
    Public Shared ReadOnly ModeProperty As DependencyProperty = DependencyProperty.Register("Mode", GetType(EditorMode), GetType(AuroraTemplate), New UIPropertyMetadata(EditorMode.None, AddressOf ModeChangedHandler))



    ''' <summary>
    ''' Zoom factor applied uniformly to the root ScaleTransform by ZoomChangedHandler; 1.0 means
    ''' unscaled. Values set directly are not clamped, while PerformZoom keeps to the range 0.2 to
    ''' 2.0.
    ''' </summary>
    Public Shared ReadOnly ZoomProperty As DependencyProperty = DependencyProperty.Register("Zoom", GetType(Double), GetType(AuroraTemplate), New  _
                                                                                                           UIPropertyMetadata(1.0, AddressOf ZoomChangedHandler))

    ''' <summary>
    ''' Determines whether or not elements snap to grid.
    ''' </summary>
    Public Shared ReadOnly SnapToGridProperty As DependencyProperty = DependencyProperty.Register("SnapToGrid", GetType(Boolean), GetType(AuroraTemplate), New  _
                                                                                                           UIPropertyMetadata(False))

    '---------------------------------------------------------------------------------
    'WRAPPERS FOR DEPENDENCY PROPERTIES
    '---------------------------------------------------------------------------------

    Public Property SelectedFontFamily() As System.Windows.Media.FontFamily
        Get
            Return GetValue(SelectedFontFamilyProperty)
        End Get
        Set(ByVal value As System.Windows.Media.FontFamily)
            SetValue(SelectedFontFamilyProperty, value)

        End Set
    End Property

    Public Property SelectedFontWeight() As System.Windows.FontWeight
        Get
            Return GetValue(SelectedFontWeightProperty)
        End Get
        Set(ByVal value As System.Windows.FontWeight)
            SetValue(SelectedFontWeightProperty, value)
        End Set
    End Property

    Public Property SelectedFontStyle() As System.Windows.FontStyle
        Get
            Return GetValue(SelectedFontStyleProperty)
        End Get
        Set(ByVal value As System.Windows.FontStyle)
            SetValue(SelectedFontStyleProperty, value)

        End Set
    End Property

    Public Property SelectedFontSize() As Double
        Get
            Return GetValue(SelectedFontSizeProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(SelectedFontSizeProperty, value)
        End Set
    End Property

    Public Property Color1() As Color
        Get
            Return GetValue(Color1Property)
        End Get
        Set(ByVal value As Color)
            SetValue(Color1Property, value)
        End Set
    End Property

    Public Property Color2() As Color
        Get
            Return GetValue(Color2Property)
        End Get
        Set(ByVal value As Color)
            SetValue(Color2Property, value)
        End Set
    End Property

    Public Property LineThickness() As Double
        Get
            Return GetValue(LineThicknessProperty)
        End Get
        Set(ByVal value As Double)
            SetValue(LineThicknessProperty, value)
        End Set
    End Property

    Public Property HorizontalTextAlignment() As HorizontalAlignment
        Get
            Return GetValue(HorizontalTextAlignmentProperty)
        End Get
        Set(value As HorizontalAlignment)
            SetValue(HorizontalTextAlignmentProperty, value)

            ' PropertyChanged is raised only when this CLR wrapper is used; a binding or SetValue
            ' call that writes the dependency property directly still runs the alignment callback
            ' but skips this notification.
            RaisePropertyChanged(HorizontalTextAlignmentEventArgs)
        End Set
    End Property

    Public Property VerticalTextAlignment() As VerticalAlignment
        Get
            Return GetValue(VerticalTextAlignmentProperty)
        End Get
        Set(value As VerticalAlignment)
            SetValue(VerticalTextAlignmentProperty, value)

            RaisePropertyChanged(VerticalTextAlignmentEventArgs)
        End Set
    End Property

    Public Property [ReadOnly]() As Boolean
        Get
            Return GetValue(ReadOnlyProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReadOnlyProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Changing ReadOnly calls Reset, which commits and clears any selection and sets every layer's
    ''' editing mode to None. The device layer then becomes current when present, otherwise the
    ''' background layer. This requires Initalize to have run, because the CurrentInkCanvas setter
    ''' uses the layer fields.
    ''' </summary>
    Private Shared Sub ReadOnlyPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = CType(sender, AuroraTemplate)

        curTemplate.Reset()

        If Not (curTemplate._deviceLayer Is Nothing) Then
            curTemplate.CurrentInkCanvas = curTemplate._deviceLayer
        Else
            curTemplate.CurrentInkCanvas = curTemplate._backgroundLayer
        End If

    End Sub



    ''' <summary>
    ''' Expresses the current top-level ink canvas in which the user is editing.
    ''' </summary>
    Protected Property CurrentInkCanvas() As InkCanvas
        Get
            Return _curInkCanvas
        End Get
        Set(ByVal value As InkCanvas)

            'Disable hit testing on all current ink canvases
            _backgroundLayer.IsHitTestVisible = False
            ' Hit testing is turned off on every layer before the chosen one is turned on, so
            ' exactly one layer receives mouse input at a time. The value must be an initialized
            ' canvas, because it is dereferenced right after being stored.
            _textLayer.IsHitTestVisible = False

            If Not _deviceLayer Is Nothing Then _deviceLayer.IsHitTestVisible = False

            _curInkCanvas = value
            _curInkCanvas.IsHitTestVisible = True

        End Set
    End Property


    ''' <summary>
    ''' SetValue runs ModeChangedHandler synchronously, so the layer and editing mode have already
    ''' switched before PropertyChanged is raised. When the template is ReadOnly, that handler
    ''' immediately forces the value back to None.
    ''' </summary>
    Public Property Mode() As EditorMode
        Get
            Return GetValue(ModeProperty)
        End Get
        Set(ByVal value As EditorMode)
            SetValue(ModeProperty, value)

            RaisePropertyChanged(ModeChangedEventArgs)
        End Set
    End Property


    ''' <summary>
    ''' Setting Layer first resets the old layer and selects the new canvas; the Mode assignment
    ''' then reaches ModeChangedHandler, which assigns the same layer again and turns on Select
    ''' editing. For example, EditorLayer = Device makes the device layer current and, through Mode
    ''' = SelectDevices, puts it in Select mode.
    ''' </summary>
    Public Property EditorLayer As EditorLayer
        Get
            Return Layer
        End Get
        Set(ByVal value As EditorLayer)

            Layer = value
            Select Case value

                Case EditorLayer.Background
                    Mode = EditorMode.SelectBackground

                Case EditorLayer.Device
                    Mode = EditorMode.SelectDevices

                Case EditorLayer.Text
                    Mode = EditorMode.SelectTextElements

            End Select

            RaisePropertyChanged(EditorLayerChangedEventArgs)
        End Set
    End Property


    ''' <summary>
    ''' Expresses the current ink canvas layer in which the user is editing in.
    ''' </summary>
    Protected Property Layer() As EditorLayer

        Get

            ' The layer is derived from which canvas is current, not stored separately. A canvas
            ' that is neither the background nor the text layer is reported as Device only when a
            ' device layer exists, otherwise as Background. Before Initalize both fields are
            ' Nothing, so the first test is Nothing Is Nothing and the result is Background.
            Return If(_curInkCanvas Is _backgroundLayer, EditorLayer.Background, If(_curInkCanvas Is _textLayer, EditorLayer.Text, If(_deviceLayer IsNot Nothing, EditorLayer.Device, EditorLayer.Background)))

        End Get
        Set(ByVal value As EditorLayer)

            ' Reset runs while the old canvas is still current, so ClearSelection commits and
            ' detaches the old layer's manipulators before the switch.
            Reset()

            Select Case value

                Case EditorLayer.Background
                    CurrentInkCanvas = _backgroundLayer

                Case EditorLayer.Device
                    CurrentInkCanvas = _deviceLayer


                Case EditorLayer.Text
                    CurrentInkCanvas = _textLayer
            End Select

        End Set
    End Property


    ''' <summary>
    ''' Expresses the the current template image used as the background in the template editor.
    ''' </summary>
    Protected Property TemplateBackground As Byte()
        Get
            ' The setter does nothing when ReadOnly. Non-null bytes are decoded and shown as an
            ' image brush on the root; Nothing restores the default brush. The bytes are stored
            ' before decoding, so bytes that fail to decode remain stored even though the display
            ' is not updated.
            Return _background
        End Get
        Set(ByVal value As Byte())

            'If the template is set to readonly then prevent modification
            If Not [ReadOnly] Then

                'Store the backing variable to a member field
                _background = value

                'Check to see if set value is Nothing
                If Not _background Is Nothing Then

                    Dim biSourceData As New BitmapImage

                    'Load the Bitmap image into a memory stream to allow it to be shown
                    'in the UI
                    Using tmpMs As New MemoryStream(_background)
                        ' With CacheOption OnLoad the whole image is decoded inside EndInit, so
                        ' the MemoryStream can be disposed when the Using block ends without
                        ' losing the picture.
                        biSourceData.BeginInit()
                        biSourceData.StreamSource = tmpMs
                        biSourceData.CacheOption = BitmapCacheOption.OnLoad
                        biSourceData.EndInit()
                    End Using

                    'Set the template size to the size of the background image if the populate size to image flag is set
                    If _setTemplateSizeToBgImage Then
                        ' Size only grows here: each dimension becomes the larger of the image
                        ' size and the current size, with an Auto (NaN) size counted as 0. For
                        ' example, a NaN height and a 300-unit image give 300, while a 500 height
                        ' and a 300 image keep 500.
                        _root.Height = Math.Max(biSourceData.Height, If(Double.IsNaN(_root.Height), 0, _root.Height))
                        _root.Width = Math.Max(biSourceData.Width, If(Double.IsNaN(_root.Width), 0, _root.Width))
                    End If

                    Dim b As New ImageBrush

                    b.ImageSource = biSourceData

                    If TypeOf _root Is Grid Then
                        CType(_root, Grid).Background = b
                    ElseIf TypeOf _root Is Border Then
                        CType(_root, Border).Background = b
                    End If

                Else

                    ' Clearing the background gives an AuroraMap the themed editing-space brush
                    ' from the resource dictionary and every other template plain white. When
                    ' sizing follows the image, Width and Height go back to Auto.
                    If TypeOf Me Is AuroraMap Then
                        If TypeOf _root Is Grid Then
                            CType(_root, Grid).Background = templateEditorStyles.Item("TemplateEditingSpaceBackground")
                        ElseIf TypeOf _root Is Border Then
                            CType(_root, Border).Background = templateEditorStyles.Item("TemplateEditingSpaceBackground")
                        End If
                    Else
                        If TypeOf _root Is Grid Then
                            CType(_root, Grid).Background = Brushes.White
                        ElseIf TypeOf _root Is Border Then
                            CType(_root, Border).Background = Brushes.White
                        End If
                    End If

                    If _setTemplateSizeToBgImage Then
                        _root.Height = Double.NaN
                        _root.Width = Double.NaN
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' The image format is kept separate from the bytes and is not checked against them;
    ''' ChangeTemplateBackground sets both together.
    ''' </summary>
    Public Property TemplateBackgroundExtension As Nullable(Of Enums.ImageExtension)
        Get
            Return _templateBackgroundExtension
        End Get
        Set(value As Nullable(Of Enums.ImageExtension))
            _templateBackgroundExtension = value
        End Set
    End Property


    ''' <summary>
    ''' The getter falls back to White when the root is neither a Grid nor a Border. The property is
    ''' also written by undo and redo through reflection, because the Bucket mode and
    ''' ChangeTemplateBackground record it by name.
    ''' </summary>
    Public Property BackgroundBrush As Brush
        Get

            Dim tempBrush As Brush = Brushes.White

            If TypeOf _root Is Grid Then
                tempBrush = CType(_root, Grid).Background
            ElseIf TypeOf _root Is Border Then
                tempBrush = CType(_root, Border).Background
            End If

            Return tempBrush


        End Get
        Set(value As Brush)


            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = value
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = value
            End If

            RaisePropertyChanged(BackgroundBrushEventArgs)

        End Set
    End Property


    ''' <summary>
    ''' Setting the name updates the dependency property directly. The NameChange event passes the
    ''' template typed as AuroraMap.
    ''' </summary>
    Public Property TemplateName As String
        Get
            Return GetValue(TemplateNameProperty)
        End Get
        Set(value As String)
            SetValue(TemplateNameProperty, value)

            ' The event passes the template as AuroraMap, so it is raised only when the instance
            ' is an AuroraMap.
            If TypeOf Me Is AuroraMap Then RaiseEvent NameChange(CType(Me, AuroraMap))

        End Set
    End Property


    ''' <summary>
    ''' Threshold value kept with a default of 140 and announced through PropertyChanged when set;
    ''' this class only stores it.
    ''' </summary>
    Public Property ZoomThreshold As Integer
        Get
            Return _zoomThreshold
        End Get
        Set(value As Integer)
            _zoomThreshold = value

            RaisePropertyChanged(ZoomThresholdChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' Upper zoom limit used by both PerformZoom and AvailableZoomValues.
    ''' </summary>
    Protected ReadOnly Property MaxZoomInValue As Double
        Get
            Return 2.0
        End Get
    End Property

    Public Property Zoom As Double
        Get
            Return GetValue(ZoomProperty)
        End Get
        Set(value As Double)
            SetValue(ZoomProperty, value)

            RaisePropertyChanged(New PropertyChangedEventArgs("Zoom"))
        End Set
    End Property

    ''' <summary>
    ''' The list is built once on first access and then reused. With MaxZoomInValue 2.0, vl is 200
    ''' and the loop yields 20, 40 … 200, stored as 0.2, 0.4 … 2.0, ten entries. The loop values are
    ''' whole numbers, so the last step lands exactly on 200 and is included.
    ''' </summary>
    Public ReadOnly Property AvailableZoomValues As List(Of Double)
        Get

            If _availableZoomValues Is Nothing Then

                _availableZoomValues = New List(Of Double)

                Dim vl As Double = MaxZoomInValue * 100.0

                For i As Double = 20.0 To vl Step 20.0
                    _availableZoomValues.Add(i / 100.0)
                Next

            End If

            Return _availableZoomValues

        End Get
    End Property


    ''' <summary>
    ''' When false, ZoomChangedHandler forces any new zoom back to 1.0, and PerformZoom and
    ''' Ctrl+wheel do nothing.
    ''' </summary>
    Public Property ZoomEnabled As Boolean
        Get
            Return _zoomEnabled
        End Get
        Set(value As Boolean)
            _zoomEnabled = value

            RaisePropertyChanged(ZoomEnabledChangedEventArgs)
        End Set
    End Property


    ''' <summary>
    ''' The value is stored and applied only once Initalize has set _root; before that the
    ''' assignment is ignored and no notification is raised. Showing the grid adds the shared
    ''' GridAdorner to the root's adorner layer, and hiding it removes that adorner.
    ''' </summary>
    Public Property ShowGrid As Boolean
        Get
            Return _showGrid
        End Get
        Set(value As Boolean)

            If Not _root Is Nothing Then

                _showGrid = value

                Dim layer As AdornerLayer = AdornerLayer.GetAdornerLayer(_root)

                If _showGrid Then
                    layer.Add(_gridAdorner)
                Else
                    layer.Remove(_gridAdorner)
                End If

                RaisePropertyChanged(ShowGridChangedEventArgs)
            End If
        End Set
    End Property

    ''' <summary>
    ''' SnapToGrid changes how BeginDrag and ResizeCurrentItem place points: they round or floor
    ''' coordinates to multiples of GridAdorner.GridIntervalValue.
    ''' </summary>
    Public Property SnapToGrid As Boolean
        Get
            Return GetValue(SnapToGridProperty)
        End Get
        Set(value As Boolean)

            SetValue(SnapToGridProperty, value)

            RaisePropertyChanged(SnapToGridChangedEventArgs)

        End Set
    End Property

#End Region


#Region " Events "


    ''' <summary>
    ''' Signature of the NameChange event; it receives the renamed template as an AuroraMap.
    ''' </summary>
    Protected Friend Delegate Sub NameChangeEventHandler(ByVal map As AuroraMap)
    ''' <summary>
    ''' Raised when a map link was deleted.
    ''' </summary>
    Protected Friend Event MapLinkDeleted As EventHandler(Of MapLinkDeleteEventArgs)

    ''' <summary>
    ''' Raised when a the template was zoomed in or out.
    ''' </summary>
    Protected Friend Event TemplateZoomedIn As EventHandler(Of ZoomEventArgs)

    ''' <summary>
    ''' Raised from the TemplateName setter, and only when the instance is an AuroraMap.
    ''' </summary>
    Protected Friend Event NameChange As NameChangeEventHandler

#End Region

#Region " Fields "
    ''' <summary>
    ''' Shared by every template instance: the last size and rotation of a single selected device,
    ''' written in ClearSelection so another device can reuse them. The defaults are 120 high, 100
    ''' wide, 0 degrees.
    ''' </summary>
    Protected Shared _previousDeviceHeight As Double = 120
    Protected Shared _previousDeviceWidth As Double = 100
    Protected Shared _previousDeviceAngle As Double = 0

    ''' <summary>
    ''' Root visual that holds the layers. Background changes are applied only when it is a Grid or
    ''' a Border; other element types keep their own background.
    ''' </summary>
    Private _root As FrameworkElement

    Private _curInkCanvas As InkCanvas

    Private _backgroundLayer As InkCanvas
    Private _deviceLayer As InkCanvas
    Private _textLayer As InkCanvas

    ''' <summary>
    ''' Overlay canvas holding one PlaceableMapItem per selected element or stroke; ClearSelection
    ''' empties it and the Delete key clears it.
    ''' </summary>
    Private _mainpulatorsContainer As Canvas

    Private _scaleTransformer As ScaleTransform

    Private _templateScrollViewer As ScrollViewer
    Private _background As Byte()

    ''' <summary>
    ''' When True, a new background image enlarges the root to fit it, and clearing the image
    ''' returns the root to Auto size.
    ''' </summary>
    Protected _setTemplateSizeToBgImage As Boolean = False
    Private _templateBackgroundExtension As Enums.ImageExtension?

    ''' <summary>
    ''' In-progress stroke for LineMode and ContinuousLine. ResizeCurrentItem creates it lazily,
    ''' Reset discards it, and ModeChangedHandler records it as Created when ContinuousLine is left.
    ''' </summary>
    Protected st As Stroke

    Protected _draggingMode As Boolean

    ''' <summary>
    ''' Anchor from which ResizeCurrentItem measures the mouse delta; it is moved after each resize
    ''' step, so each delta is incremental.
    ''' </summary>
    Protected _mouseStart As Point
    Private _initialMouseStart As Point

    ''' <summary>
    ''' Element being sized by a drag. It is typed Object, so Width, Height and the InkCanvas
    ''' position calls on it are late-bound and the object must support them at run time.
    ''' </summary>
    Protected _itemBeingResized As Object
    ''' <summary>
    ''' ResizeCurrentItem removes the last stylus point whenever the stroke has more points than
    ''' this count, so points past the count act as a rubber band. With 1, the stroke [p0] becomes
    ''' [p0, p1] on the first move and [p0, p2] on the next, a straight line from the start to the
    ''' pointer. Reset sets it back to 1.
    ''' </summary>
    Protected _continuousLineCount As Integer = 1 'zero represent default behaviour of the ink pencil.

    Protected mouseIsDown As Boolean
    ''' <summary>
    ''' Point in root coordinates that TemplateScrollViewer_ScrollChanged scrolls around after a
    ''' zoom changes the scroll extent; Nothing means no correction is pending.
    ''' </summary>
    Protected _centerOfZoom As Point?
    ''' <summary>
    ''' Zoom step size, and also the smallest zoom PerformZoom accepts.
    ''' </summary>
    Protected _zoomMagnification As Double = 0.2

    Private _zoomThreshold As Integer = 140 'default zoom in degree to render in a lower bitmap quality
    Private _zoomEnabled As Boolean = True

    Private _availableZoomValues As List(Of Double)

    ''' <summary>
    ''' Resource dictionary loaded in the constructor; it supplies the
    ''' "TemplateEditingSpaceBackground" brush used for empty templates.
    ''' </summary>
    Protected templateEditorStyles As New ResourceDictionary

    ''' <summary>
    ''' Grid overlay created over the root in Initalize and added to or removed from the adorner
    ''' layer by ShowGrid.
    ''' </summary>
    Protected _gridAdorner As GridAdorner

    Private _showGrid As Boolean

#End Region

#Region " Constructor "


    ''' <summary>
    ''' Instance field initializers, including stateWatcher, run before this body, so the
    ''' StateManager already exists when its PropertyChanged is hooked here.
    ''' </summary>
    Sub New()

        templateEditorStyles.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")
        AddHandler stateWatcher.PropertyChanged, AddressOf StateWatcherPropertyChanged

    End Sub

    ''' <summary>
    ''' Must run before any layer, mode or zoom member is used, because they all dereference the
    ''' fields set here. Undo history is cleared first. Each call attaches the event handlers again.
    ''' </summary>
    Public Sub Initalize(ByVal root As FrameworkElement, ByVal backgroundLayer As InkCanvas, ByVal textLayer As InkCanvas, ByVal mainpulatorsContainer As Canvas, ByVal templateScrollViewer As ScrollViewer, ByVal rootScaleTransformer As ScaleTransform)

        stateWatcher.Clear()

        _backgroundLayer = backgroundLayer
        _textLayer = textLayer

        _mainpulatorsContainer = mainpulatorsContainer

        _root = root
        _gridAdorner = New GridAdorner(_root)

        _backgroundLayer.DefaultDrawingAttributes.IsHighlighter = False
        _scaleTransformer = rootScaleTransformer

        _templateScrollViewer = templateScrollViewer

        _backgroundLayer.DefaultDrawingAttributes.Color = Color1

        _backgroundLayer.EditingMode = InkCanvasEditingMode.None
        _textLayer.EditingMode = InkCanvasEditingMode.None

        ' The control's own font matches the defaults of SelectedFontSize and SelectedFontFamily,
        ' so text created under it starts with the same settings the toolbar shows.
        Me.FontSize = 12
        Me.FontFamily = New System.Windows.Media.FontFamily("Arial")

        ' Layer = Text calls Reset, which uses the manipulator container and both layers, so it
        ' must come after they are assigned. At this point _deviceLayer is still Nothing, even
        ' when called from the device overload.
        Layer = EditorLayer.Text

        AddHandler _textLayer.SelectionChanged, AddressOf Template_SelectionChanged
        AddHandler _backgroundLayer.SelectionChanged, AddressOf Template_SelectionChanged

        AddHandler _mainpulatorsContainer.MouseLeftButtonUp, AddressOf MainpulatorsContainer_MouseLeftButtonUp

        AddHandler _templateScrollViewer.ScrollChanged, AddressOf TemplateScrollViewer_ScrollChanged

        AddHandler _templateScrollViewer.PreviewMouseWheel, AddressOf TemplateScrollViewer_PreviewMouseWheel

    End Sub

    ''' <summary>
    ''' Runs the common setup first, so the initial Layer = Text happens without a device layer; the
    ''' device layer is added afterwards with editing turned off and the same selection handler.
    ''' </summary>
    Public Sub Initalize(ByVal root As Grid, ByVal backgroundLayer As InkCanvas, ByVal textLayer As InkCanvas, ByVal mainpulatorsContainer As Canvas, ByVal templateScrollViewer As ScrollViewer, ByVal rootScaleTransformer As ScaleTransform, ByVal deviceLayer As InkCanvas)

        Initalize(CType(root, FrameworkElement), backgroundLayer, textLayer, mainpulatorsContainer, templateScrollViewer, rootScaleTransformer)

        _deviceLayer = deviceLayer
        _deviceLayer.EditingMode = InkCanvasEditingMode.None

        AddHandler _deviceLayer.SelectionChanged, AddressOf Template_SelectionChanged

    End Sub


    ''' <summary>
    ''' PerformZoom looks only at the sign of its argument, so +1 makes a single step in.
    ''' </summary>
    Public Sub IncreaseZoom()
        PerformZoom(1)
    End Sub

    Public Sub DecreaseZoom()
        PerformZoom(-1)
    End Sub

    ''' <summary>
    ''' CanUndo and CanRedo notifications for this path arrive through StateWatcherPropertyChanged.
    ''' </summary>
    Public Sub Undo()
        stateWatcher.Undo()
    End Sub

    Public Sub Redo()
        stateWatcher.Redo()

        RaisePropertyChanged(CanUndoChangedEventArgs)
        RaisePropertyChanged(CanRedoChangedEventArgs)
    End Sub


    Public ReadOnly Property CanUndo As Boolean
        Get
            Return stateWatcher.CanUndo
        End Get
    End Property

    Public ReadOnly Property CanRedo As Boolean
        Get
            Return stateWatcher.CanRedo
        End Get
    End Property

    ''' <summary>
    ''' Sets the current template background and its associated extension
    ''' </summary>
    Public Sub ChangeTemplateBackground(ByVal value As Byte(), ext As Nullable(Of Enums.ImageExtension))

        If Not [ReadOnly] Then
            Dim tmpHeight As Double = _root.Height
            Dim tmpWidth As Double = _root.Width

            Dim tmpByteArray As Byte() = _background

            Dim tmpBackgroundBrush As Brush = Nothing

            If TypeOf _root Is Grid Then
                tmpBackgroundBrush = CType(_root, Grid).Background
            ElseIf TypeOf _root Is Border Then
                tmpBackgroundBrush = CType(_root, Border).Background
            End If


            TemplateBackground = value
            TemplateBackgroundExtension = ext

            ' The bytes themselves are not recorded. Undo puts back Height and Width on the root
            ' and the previous BackgroundBrush on the template by reflection. The final expression
            ' casts to Border whenever the root is not a Grid, so the root must be one of those
            ' two types here.
            stateWatcher.Add(New PropertyStateMomento(_root, Nothing, {"Height", "Width"}, {tmpHeight, tmpWidth}, {_root.Height, _root.Width}), _
                             New PropertyStateMomento(Me, Nothing, {"BackgroundBrush"}, {tmpBackgroundBrush}, {If(TypeOf _root Is Grid, CType(_root, Grid).Background, CType(_root, Border).Background)}))

        End If

    End Sub

#End Region

#Region " DependencyProperty callbacks "

    ''' <summary>
    ''' Runs on every Mode change: it records any open continuous line, picks the layer for the new
    ''' mode, then sets that layer's editing mode or runs the one-shot action (Bucket fill, photo
    ''' import). When ReadOnly, it only forces the mode back to None.
    ''' </summary>
    Private Shared Sub ModeChangedHandler(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = sender

        Dim nValue As EditorMode = e.NewValue

        If Not curTemplate.ReadOnly Then

            ' The open continuous-line stroke is recorded as Created on the current canvas before
            ' the Select Case below, because switching layers calls Reset, which sets st to
            ' Nothing. If no stroke was started, st is Nothing and RestoreState later skips that
            ' entry.
            If e.OldValue = EditorMode.ContinuousLine And nValue <> EditorMode.ContinuousLine Then curTemplate.stateWatcher.Add(curTemplate.st, curTemplate.CurrentInkCanvas, {"Created"}, Nothing, Nothing)

            ' Placement and selection modes pick their own layer; None only resets and keeps the
            ' current canvas; every other mode (drawing, Bucket, photo and barcode placement)
            ' works on the background layer.
            Select Case nValue

                Case EditorMode.DevicePlacement, EditorMode.MapLinkPlacement, EditorMode.SelectDevices
                    curTemplate.Layer = EditorLayer.Device

                Case EditorMode.LabelPlacement, EditorMode.SelectTextElements
                    curTemplate.Layer = EditorLayer.Text

                Case EditorMode.None

                    curTemplate.Reset()

                Case Else
                    curTemplate.Layer = EditorLayer.Background

            End Select


            ' The layer switch above left every editing mode at None. Only Pencil turns on native
            ' inking; LineMode and ContinuousLine stay at None because their strokes are built by
            ' hand in ResizeCurrentItem.
            Select Case nValue

                Case EditorMode.Pencil, EditorMode.LineMode, EditorMode.ContinuousLine

                    curTemplate._backgroundLayer.DefaultDrawingAttributes.Color = curTemplate.Color1

                    If nValue = EditorMode.Pencil Then curTemplate._backgroundLayer.EditingMode = InkCanvasEditingMode.Ink

                Case EditorMode.SelectDevices
                    ' Requires the device overload of Initalize; otherwise _deviceLayer is Nothing
                    ' here.
                    curTemplate._deviceLayer.EditingMode = InkCanvasEditingMode.Select

                Case EditorMode.SelectBackground
                    curTemplate._backgroundLayer.EditingMode = InkCanvasEditingMode.Select

                Case EditorMode.SelectTextElements
                    curTemplate._textLayer.EditingMode = InkCanvasEditingMode.Select

                ' Bucket fills the whole background with Color1. _background is cleared directly
                ' instead of through TemplateBackground, so the root keeps its size and the brush
                ' is not first reset to the default. Both changes go into one undo entry.
                ' TemplateBackground is Protected, so undo finds it through the non-public
                ' reflection lookup in RestoreState.
                Case EditorMode.Bucket

                    Dim b As New SolidColorBrush(curTemplate.Color1)

                    Dim p As New PropertyStateMomento(curTemplate, Nothing, {"TemplateBackground"}, {curTemplate._background}, {Nothing})
                    Dim p2 As New PropertyStateMomento(curTemplate, Nothing, {"BackgroundBrush"}, {curTemplate.BackgroundBrush}, {b})
                    curTemplate._background = Nothing

                    curTemplate.BackgroundBrush = b

                    curTemplate.stateWatcher.Add(p, p2)

                Case EditorMode.PhotoPlacement

                    ' This nested assignment re-enters ModeChangedHandler with SelectBackground,
                    ' so the background layer is in Select mode before the image is added and
                    ' selected.
                    curTemplate.Mode = EditorMode.SelectBackground

                    Dim img As New TemplateImage

                    Dim dia As New Microsoft.Win32.OpenFileDialog

                    dia.FileName = "Photo"
                    dia.DefaultExt = ".jpg"
                    dia.Filter = "All images|*.jpg;*.jpeg;*.jpe;*.bmp;*.gif;*.ico;*.png;*.tif;*.tiff;*.hpd;*.jxr;*.wdp|JPEG image|*.jpg;*.jpeg;*.jpe|Windows BMP image|*.bmp|GIF image|*.gif|PNG image|*.png|TIFF image|*.tif;*.tiff|JPEG XR|*.hpd;*.jxr;*.wdp"
                    dia.FilterIndex = 0
                    dia.Multiselect = False

                    Dim bi As New BitmapImage

                    If dia.ShowDialog Then

                        If dia.FileNames.Count > 0 Then

                            ' Gives the extension in lower case without its dot, for example
                            ' "C:\x\Photo.JPG" → ".jpg" → "jpg". The length passed to Substring
                            ' comes from the original-case extension, which has the same length.
                            Dim extension As String = System.IO.Path.GetExtension(dia.FileNames(0).ToLower).Substring(1, System.IO.Path.GetExtension(dia.FileNames(0)).Length - 1)

                            ' Enum TryParse is case-sensitive, so the lower-cased text must match
                            ' a member name exactly. On failure img.Extension receives the enum's
                            ' default value.
                            Enums.ImageExtension.TryParse(extension, img.Extension)

                            Dim formatConverted As System.Drawing.Imaging.ImageFormat = ValvivioImage.GetImageFormat(img.Extension)

                            Using ms As MemoryStream = ValvivioImage.ResizeBitmapToFitDimensions(dia.FileNames(0), formatConverted, curTemplate._root.Height, curTemplate._root.Width)
                                bi.BeginInit()
                                bi.StreamSource = ms
                                bi.CacheOption = BitmapCacheOption.OnLoad
                                bi.EndInit()
                            End Using

                            ' The element starts at the loaded bitmap's size, and with Stretch.Fill
                            ' the picture fills that box exactly.
                            img.Height = bi.Height
                            img.Width = bi.Width

                            ' A GIF larger than the root in either dimension is sized exactly to
                            ' the root, and Stretch.Fill then stretches it to that box. For
                            ' example, a 500×200 GIF on a 400×300 root becomes a 400×300 element.
                            If formatConverted Is System.Drawing.Imaging.ImageFormat.Gif Then

                                If bi.Width > curTemplate._root.Width Or bi.Height > curTemplate._root.Height Then
                                    img.Height = curTemplate._root.Height
                                    img.Width = curTemplate._root.Width
                                End If

                            End If

                            img.Source = bi

                            img.Stretch = Stretch.Fill

                            ' Marks the new image as the drag target, so the next BeginDrag and
                            ' ResizeCurrentItem calls act on it.
                            curTemplate._itemBeingResized = img

                            curTemplate.CurrentInkCanvas.Children.Add(img)

                            ' The image is placed at the canvas origin, and its transform origin
                            ' is set to the centre so that the RotateTransform added on selection
                            ' turns it about its middle.
                            InkCanvas.SetLeft(img, 0)
                            InkCanvas.SetTop(img, 0)


                            img.RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)

                            ' Selecting the image raises SelectionChanged, which wraps it in a
                            ' manipulator; the Created record follows, so undo removes the image
                            ' from this canvas.
                            curTemplate.SelectElement(img)

                            curTemplate.stateWatcher.Add(img, curTemplate.CurrentInkCanvas, {"Created"}, Nothing, Nothing)

                        End If

                    End If


                Case EditorMode.BarCodePlacement


            End Select

        Else
            ' Reads the value directly and writes None only if it differs. The nested SetValue
            ' re-enters this handler with ReadOnly still set, and the check then stops further
            ' recursion.
            If curTemplate.GetValue(ModeProperty) <> EditorMode.None Then
                curTemplate.SetValue(ModeProperty, EditorMode.None)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Rebuilds the background layer's default pen from the current Color1 and LineThickness
    ''' whichever of the three properties changed, then passes only the changed property on to the
    ''' selected items. The text and device layers keep their own drawing attributes.
    ''' </summary>
    Private Shared Sub ConfigureDrawingAttributes(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = sender

        Dim curDa As New Ink.DrawingAttributes

        With curDa

            .Color = curTemplate.Color1
            .IsHighlighter = False
            .IgnorePressure = True
            .StylusTip = StylusTip.Rectangle
            .Height = curTemplate.LineThickness
            .Width = curTemplate.LineThickness

        End With

        'Set the drawing attributes
        curTemplate._backgroundLayer.DefaultDrawingAttributes = curDa

        If e.Property Is Color1Property Then

            curTemplate.ConfigureSelecetdItemsColor1()

        ElseIf e.Property Is Color2Property Then

            curTemplate.ConfigureSelecetdItemsColor2()

        ElseIf e.Property Is LineThicknessProperty Then

            curTemplate.ConfigureSelecetdItemsLineThickness()

        End If


    End Sub

    ''' <summary>
    ''' Pushes Color1 onto each selected item according to its kind: outline for shapes, outline and
    ''' foreground for map links, foreground for barcodes and plain ContentControls, ink colour for
    ''' strokes and ForegroundColor for MapLabels. A manipulator with no SelectedItem updates its
    ''' SelectedMapLabel instead.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsColor1()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            Dim colorBrush As New SolidColorBrush(Color1)

            If Not pMapItem.SelectedItem Is Nothing Then

                ' IsSubclassOf matches any concrete Shape type, such as a Rectangle or an Ellipse,
                ' so every drawn shape takes the outline brush.
                If pMapItem.SelectedItem.GetType Is GetType(Shape) Or pMapItem.SelectedItem.GetType.IsSubclassOf(GetType(Shape)) Then

                    Dim curShape As Shape = CType(pMapItem.SelectedItem, Shape)

                    curShape.Stroke = colorBrush

                ElseIf pMapItem.SelectedItem.GetType Is GetType(MapLink) Then

                    CType(pMapItem.SelectedItem, MapLink).OutlineColor = Color1
                    CType(pMapItem.SelectedItem, MapLink).Foreground = colorBrush

                ElseIf TypeOf pMapItem.SelectedItem Is ValvivioBarcode Then

                    CType(pMapItem.SelectedItem, ValvivioBarcode).Foreground = colorBrush

                    ' The wrapper and its inner Barcode both get the brush, and both are laid out
                    ' at once so the barcode shows the new colour immediately.
                    CType(CType(pMapItem.SelectedItem, ValvivioBarcode).Barcode, Control).Foreground = colorBrush

                    CType(pMapItem.SelectedItem, ValvivioBarcode).UpdateLayout()
                    CType(CType(pMapItem.SelectedItem, ValvivioBarcode).Barcode, UIElement).UpdateLayout()

                ElseIf TypeOf pMapItem.SelectedItem Is RadBarcodeQR Then

                    CType(pMapItem.SelectedItem, RadBarcodeQR).Foreground = colorBrush

                    CType(pMapItem.SelectedItem, UIElement).UpdateLayout()

                ElseIf TypeOf pMapItem.SelectedItem Is RadBarcodePDF417 Then

                    CType(pMapItem.SelectedItem, RadBarcodePDF417).Foreground = colorBrush

                    CType(pMapItem.SelectedItem, UIElement).UpdateLayout()

                ElseIf pMapItem.SelectedItem.GetType Is GetType(Stroke) Then

                    Dim inkStroke As Stroke = CType(pMapItem.SelectedItem, Stroke)

                    ' The stroke's own DrawingAttributes object is changed in place, so the stroke
                    ' already on the canvas repaints in the new colour.
                    inkStroke.DrawingAttributes.Color = Color1

                ElseIf TypeOf pMapItem.SelectedItem Is MapLabel Then

                    CType(pMapItem.SelectedItem, MapLabel).ForegroundColor = Color1

                ElseIf pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                    CType(pMapItem.SelectedItem, ContentControl).Foreground = colorBrush

                End If

            ElseIf Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.ForegroundColor = Color1

            End If

        Next

    End Sub

    ''' <summary>
    ''' Pushes Color2 as the fill or background of selected shapes, map links, barcodes, MapLabels
    ''' and plain ContentControls. Ink strokes have no fill and are skipped, and unlike Color1 there
    ''' is no SelectedMapLabel fallback.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsColor2()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            'Get the current formatable item object
            If Not pMapItem.SelectedItem Is Nothing Then

                'Determine what type of object it is and configure its colour 2 property accordingly
                If pMapItem.SelectedItem.GetType Is GetType(Shape) Or pMapItem.SelectedItem.GetType.IsSubclassOf(GetType(Shape)) Then

                    Dim curShape As Shape = CType(pMapItem.SelectedItem, Shape)

                    curShape.Fill = New SolidColorBrush(Color2)

                ElseIf TypeOf pMapItem.SelectedItem Is MapLink Then

                    CType(pMapItem.SelectedItem, MapLink).FillColor = Color2

                ElseIf TypeOf pMapItem.SelectedItem Is ValvivioBarcode Then

                    CType(pMapItem.SelectedItem, ValvivioBarcode).Background = New SolidColorBrush(Color2)
                    CType(CType(pMapItem.SelectedItem, ValvivioBarcode).Barcode, Control).Background = New SolidColorBrush(Color2)

                    CType(pMapItem.SelectedItem, ValvivioBarcode).UpdateLayout()
                    CType(CType(pMapItem.SelectedItem, ValvivioBarcode).Barcode, UIElement).UpdateLayout()

                ElseIf TypeOf pMapItem.SelectedItem Is RadBarcodeQR Then

                    CType(pMapItem.SelectedItem, RadBarcodeQR).Background = New SolidColorBrush(Color2)

                    CType(pMapItem.SelectedItem, UIElement).UpdateLayout()

                ElseIf TypeOf pMapItem.SelectedItem Is RadBarcodePDF417 Then

                    CType(pMapItem.SelectedItem, RadBarcodePDF417).Background = New SolidColorBrush(Color2)

                    CType(pMapItem.SelectedItem, UIElement).UpdateLayout()

                ElseIf TypeOf pMapItem.SelectedItem Is MapLabel Then

                    CType(pMapItem.SelectedItem, MapLabel).Background = New SolidColorBrush(Color2)

                ElseIf pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                    CType(pMapItem.SelectedItem, ContentControl).Background = New SolidColorBrush(Color2)


                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' Only shapes, map links and ink strokes carry a line thickness; strokes get the value as both
    ''' pen height and pen width.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsLineThickness()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedItem Is Nothing Then

                If pMapItem.SelectedItem.GetType Is GetType(Shape) Or pMapItem.SelectedItem.GetType.IsSubclassOf(GetType(Shape)) Then

                    Dim curShape As Shape = CType(pMapItem.SelectedItem, Shape)

                    curShape.StrokeThickness = LineThickness

                ElseIf pMapItem.SelectedItem.GetType Is GetType(MapLink) Then

                    CType(pMapItem.SelectedItem, MapLink).LineThickness = LineThickness

                ElseIf pMapItem.SelectedItem.GetType Is GetType(Stroke) Then

                    Dim inkStroke As Stroke = CType(pMapItem.SelectedItem, Stroke)

                    inkStroke.DrawingAttributes.Height = LineThickness
                    inkStroke.DrawingAttributes.Width = LineThickness

                End If

            End If

        Next

    End Sub

    ''' <summary>
    ''' A MapLabel is checked first here, the reverse of the colour updaters. After a plain
    ''' ContentControl's font changes, UpdateLayout forces a measure so ActualHeight and ActualWidth
    ''' already reflect the new size, and the manipulator is then fitted to them; going from 12 to
    ''' 24 enlarges both together.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontSize()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.FontSize = SelectedFontSize

            ElseIf Not pMapItem.SelectedItem Is Nothing AndAlso pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                Dim curLabel As ContentControl = pMapItem.SelectedItem

                curLabel.FontSize = SelectedFontSize
                curLabel.UpdateLayout()

                pMapItem.Height = curLabel.ActualHeight
                pMapItem.Width = curLabel.ActualWidth

            End If

        Next


    End Sub

    ''' <summary>
    ''' Same pattern as the font-size updater: the font family goes to a MapLabel first, otherwise
    ''' to a plain ContentControl, whose manipulator is then resized to the re-measured control.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontFamily()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.FontFamily = SelectedFontFamily


            ElseIf Not pMapItem.SelectedItem Is Nothing AndAlso pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                Dim curLabel As ContentControl = pMapItem.SelectedItem

                curLabel.FontFamily = SelectedFontFamily
                curLabel.UpdateLayout()

                pMapItem.Height = curLabel.ActualHeight
                pMapItem.Width = curLabel.ActualWidth

            End If


        Next

    End Sub

    ''' <summary>
    ''' Font weight is applied with the same MapLabel-first order and manipulator resize as the
    ''' other font updaters.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontWeight()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.FontWeight = SelectedFontWeight


            ElseIf Not pMapItem.SelectedItem Is Nothing AndAlso pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                Dim curLabel As ContentControl = pMapItem.SelectedItem

                curLabel.FontWeight = SelectedFontWeight
                curLabel.UpdateLayout()

                pMapItem.Height = curLabel.ActualHeight
                pMapItem.Width = curLabel.ActualWidth

            End If

        Next

    End Sub

    ''' <summary>
    ''' Font style is applied with the same MapLabel-first order and manipulator resize as the other
    ''' font updaters.
    ''' </summary>
    Private Sub ConfigureSelecetdItemsFontStyle()

        For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            If Not pMapItem.SelectedMapLabel Is Nothing Then

                pMapItem.SelectedMapLabel.FontStyle = SelectedFontStyle


            ElseIf Not pMapItem.SelectedItem Is Nothing AndAlso pMapItem.SelectedItem.GetType Is GetType(ContentControl) Then

                Dim curLabel As ContentControl = pMapItem.SelectedItem

                curLabel.FontStyle = SelectedFontStyle
                curLabel.UpdateLayout()

                pMapItem.Height = curLabel.ActualHeight
                pMapItem.Width = curLabel.ActualWidth

            End If

        Next

    End Sub


    ''' <summary>
    ''' Static callbacks that convert the sender and call the matching selected-item updater; each
    ''' runs only when the stored value actually changes.
    ''' </summary>
    Private Shared Sub OnFontSizePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = TryCast(sender, AuroraTemplate)

        curTemplate.ConfigureSelecetdItemsFontSize()

    End Sub

    Private Shared Sub OnFontFamilyPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = CType(sender, AuroraTemplate)

        curTemplate.ConfigureSelecetdItemsFontFamily()

    End Sub


    Private Shared Sub OnFontWeightPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = CType(sender, AuroraTemplate)

        curTemplate.ConfigureSelecetdItemsFontWeight()

    End Sub

    Private Shared Sub OnFontStylePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = CType(sender, AuroraTemplate)

        curTemplate.ConfigureSelecetdItemsFontStyle()

    End Sub

    ''' <summary>
    ''' Handler for a manipulator's FormatCopied event. It copies the format into the template's own
    ''' settings, and each assignment that changes a value runs its callback, so the copied format
    ''' is also pushed onto every selected item. Text-only formats copy the fonts and, when present,
    ''' Color2.
    ''' </summary>
    Private Sub FormatCopied(ByVal sender As Object, ByVal e As TextFormatEventArgs)

        ' This assignment already rebuilds the background pen with the old LineThickness; the
        ' explicit build below uses the copied thickness, and the LineThickness assignment
        ' rebuilds it once more only if that value changed.
        Color1 = e.Color1.Color

        If e.TextOnlyElements Then

            SelectedFontFamily = e.FontFamily
            SelectedFontWeight = e.FontWeight
            SelectedFontStyle = e.FontStyle
            SelectedFontSize = e.FontSize

            If Not e.Color2 Is Nothing Then Color2 = e.Color2.Color

        Else

            Dim curDa As New Ink.DrawingAttributes

            With curDa

                .Color = e.Color1.Color
                .IsHighlighter = False
                .IgnorePressure = True
                .StylusTip = StylusTip.Rectangle
                .Height = e.LineThickness
                .Width = e.LineThickness

            End With

            'Set the drawing attributes
            _backgroundLayer.DefaultDrawingAttributes = curDa

            'Copy over the remaining formatting elements
            Color2 = e.Color2.Color
            LineThickness = e.LineThickness

        End If


    End Sub


    ''' <summary>
    ''' Applies every current setting to the selection even if nothing changed, for example after
    ''' new items were selected. The font updaters also resize the manipulators of plain
    ''' ContentControls.
    ''' </summary>
    Public Sub ApplyCurrentFormatConfiguration()
        ConfigureSelecetdItemsColor1()
        ConfigureSelecetdItemsColor2()
        ConfigureSelecetdItemsLineThickness()
        ConfigureSelecetdItemsFontSize()
        ConfigureSelecetdItemsFontFamily()
        ConfigureSelecetdItemsFontWeight()
        ConfigureSelecetdItemsFontStyle()
    End Sub

#End Region

#Region " Drawing "

    ''' <summary>
    ''' A new shape takes the current outline, fill and thickness. Stretch.Fill scales its geometry
    ''' to whatever Width and Height the resize logic gives it.
    ''' </summary>
    Protected Sub SetShapeAttributes(ByVal shape As Shape)

        shape.Stroke = New SolidColorBrush(Color1)
        shape.Fill = New SolidColorBrush(Color2)
        shape.Stretch = Stretch.Fill
        shape.StrokeThickness = LineThickness

    End Sub

    ''' <summary>
    ''' Commits and clears the selection, turns off editing on every layer, and discards the open
    ''' line stroke without recording it; ModeChangedHandler records that stroke before this runs
    ''' when ContinuousLine is left.
    ''' </summary>
    Protected Sub Reset()

        ClearSelection()

        _backgroundLayer.EditingMode = InkCanvasEditingMode.None
        _textLayer.EditingMode = InkCanvasEditingMode.None

        If Not _deviceLayer Is Nothing Then _deviceLayer.EditingMode = InkCanvasEditingMode.None

        _continuousLineCount = 1

        st = Nothing

    End Sub


    ''' <summary>
    ''' The history is cleared after Reset, so any undo entry that ClearSelection just committed is
    ''' discarded too. The brush set here overrides whatever the TemplateBackground setter chose,
    ''' using the themed brush when enabled and none when disabled. Removing children and strokes is
    ''' not recorded for undo.
    ''' </summary>
    Protected Sub ClearTemplate()

        Reset()

        stateWatcher.Clear()

        TemplateBackground = Nothing
        TemplateBackgroundExtension = Nothing

        If Me.IsEnabled = True Then
            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = templateEditorStyles.Item("TemplateEditingSpaceBackground")
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = templateEditorStyles.Item("TemplateEditingSpaceBackground")
            End If
        Else
            If TypeOf _root Is Grid Then
                CType(_root, Grid).Background = Nothing
            ElseIf TypeOf _root Is Border Then
                CType(_root, Border).Background = Nothing
            End If
        End If

        If Not _deviceLayer Is Nothing Then _deviceLayer.Children.Clear()
        _textLayer.Children.Clear()

        _backgroundLayer.Strokes.Clear()
        _backgroundLayer.Children.Clear()

    End Sub

#End Region

#Region " Thumb dragging and selection actions "

    ''' <summary>
    ''' Starts a drag at the pointer. With snapping and a target item, the start is floored to the
    ''' grid and the item shrinks to 1×1 at that corner; with an interval of 10, (37, 52) becomes
    ''' (30, 50).
    ''' </summary>
    Protected Sub BeginDrag()

        _draggingMode = True
        _mouseStart = Mouse.GetPosition(CurrentInkCanvas)
        _initialMouseStart = Mouse.GetPosition(CurrentInkCanvas)

        If SnapToGrid And Not _itemBeingResized Is Nothing Then

            _mouseStart.X = Math.Floor(_mouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            _mouseStart.Y = Math.Floor(_mouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

            _initialMouseStart.X = Math.Floor(_initialMouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
            _initialMouseStart.Y = Math.Floor(_initialMouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

            _itemBeingResized.Height = 1
            _itemBeingResized.Width = 1

            InkCanvas.SetLeft(_itemBeingResized, _mouseStart.X)
            InkCanvas.SetTop(_itemBeingResized, _mouseStart.Y)

        End If

    End Sub

    ''' <summary>
    ''' Called on each mouse move during a drag. Outside the line modes it resizes the target by the
    ''' delta since the last anchor, growing to the right and downward; in the line modes it builds
    ''' or extends the rubber-band stroke st.
    ''' </summary>
    Protected Sub ResizeCurrentItem()

        Dim lH As Double
        Dim lW As Double

        ' The size before resizing is kept so the snapping branch below can tell whether
        ' ResizeElement actually changed anything.
        If Not _itemBeingResized Is Nothing Then
            lW = _itemBeingResized.Width
            lH = _itemBeingResized.Height
        End If


        Dim pt As Point = Mouse.GetPosition(CurrentInkCanvas)

        Dim delta As Vector = Point.Subtract(pt, _mouseStart)

        If Me.Mode <> EditorMode.LineMode And Me.Mode <> EditorMode.ContinuousLine And Not _itemBeingResized Is Nothing Then

            ResizeThumb.ResizeElement(_itemBeingResized, SnapToGrid, CurrentInkCanvas, delta.X, delta.Y, HorizontalAlignment.Right, VerticalAlignment.Bottom)

        Else

            ' The stroke is created lazily at the pointer, rounded to the nearest grid point when
            ' snapping. The layer's default attributes are cloned, so later changes to the
            ' defaults do not alter this stroke, and the colour is forced to Color1.
            If st Is Nothing Then

                Dim sp As New StylusPointCollection

                Dim cur As Point = Mouse.GetPosition(CurrentInkCanvas)

                If Not SnapToGrid Then

                    sp.Add(New StylusPoint(cur.X, cur.Y))

                Else

                    Dim sp_x As Double = Math.Round(cur.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    Dim sp_y As Double = Math.Round(cur.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

                    sp.Add(New StylusPoint(sp_x, sp_y))

                End If

                st = New Stroke(sp)

                st.DrawingAttributes = CurrentInkCanvas.DefaultDrawingAttributes.Clone


                st.DrawingAttributes.Color = Color1

            End If

            ' Drops the previous rubber-band end point before adding the new one, so the stroke
            ' never holds more than _continuousLineCount + 1 points.
            If st.StylusPoints.Count > _continuousLineCount Then st.StylusPoints.RemoveAt(st.StylusPoints.Count - 1)

            If Not SnapToGrid Then

                st.StylusPoints.Add(New StylusPoint(pt.X, pt.Y))

            Else

                ' The end point is rounded to the nearest grid point; with an interval of 10, (44,
                ' 56) becomes (40, 60).
                Dim sp_x As Double = Math.Round(pt.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                Dim sp_y As Double = Math.Round(pt.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

                Dim delta_x As Double = Math.Round(delta.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                Dim delta_y As Double = Math.Round(delta.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

                Dim sa() As StylusPoint = st.StylusPoints.ToArray

                st.StylusPoints.Add(New StylusPoint(sp_x, sp_y))

            End If

        End If

        ' Without snapping the anchor follows the pointer on every call, so each delta is
        ' incremental. With snapping and a target item, the anchor moves, rounded to the grid,
        ' only when the size really changed, so small moves add up until they cross a grid step.
        If SnapToGrid Then

            If Me.Mode <> EditorMode.LineMode And Me.Mode <> EditorMode.ContinuousLine And Not _itemBeingResized Is Nothing Then

                If lH <> _itemBeingResized.Height Or lW <> _itemBeingResized.Width Then

                    _mouseStart = Mouse.GetPosition(CurrentInkCanvas)

                    _mouseStart.X = Math.Round(_mouseStart.X / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue
                    _mouseStart.Y = Math.Round(_mouseStart.Y / GridAdorner.GridIntervalValue) * GridAdorner.GridIntervalValue

                End If

            End If


        Else
            _mouseStart = Mouse.GetPosition(CurrentInkCanvas)
        End If

    End Sub
#End Region

#Region " Thumb visual and manipulation group management "

    ''' <summary>
    ''' Handles SelectionChanged from every layer. A non-empty native selection is replaced by
    ''' manipulators: the previous selection is committed, and for each element the Top/Left values,
    ''' every writable property and the rotation angle are snapshotted for ClearSelection to compare
    ''' later, while strokes are snapshotted as clones. The native selection is then cleared and the
    ''' canvas made hit-test invisible, so mouse input goes to the manipulators.
    ''' </summary>
    Private Sub Template_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        If _selectedItemPrestates Is Nothing Then _selectedItemPrestates = New List(Of PropertyStateMomento)

        ' An empty InkCanvas selection reports Rect.Empty, whose height is negative infinity, so
        ' this test means the selection is not empty.
        If Not Double.IsInfinity(CurrentInkCanvas.GetSelectionBounds.Height) Then

            ClearSelection()

            For Each element As FrameworkElement In CurrentInkCanvas.GetSelectedElements

                Dim placeableMapItem As PlaceableMapItem = CreatePlaceableMapItem(element)

                ' A MapLabel leaves select mode while its properties are snapshotted and enters it
                ' again at the end of the loop body, so the snapshot holds its normal values.
                If TypeOf element Is MapLabel Then CType(element, MapLabel).LeaveSelectMode()

                Canvas.SetTop(placeableMapItem, InkCanvas.GetTop(element))
                Canvas.SetLeft(placeableMapItem, InkCanvas.GetLeft(element))

                placeableMapItem.Visibility = Visibility.Visible

                ' The snapshot whose first name is "Top" is the one ClearSelection identifies as
                ' the position record; the values follow the same Top, Left order.
                _selectedItemPrestates.Add(New PropertyStateMomento(element, CurrentInkCanvas, {"Top", "Left"}, {InkCanvas.GetTop(element), InkCanvas.GetLeft(element)}, Nothing))

                ' Every writable public property is captured with its current value;
                ' ClearSelection later compares each one by name and index.
                Dim pinfs As PropertyInfo() = element.GetType.GetProperties()

                'Foreach property that can have its value be set, place in a prestate object so that it can be used as an undo later
                Dim props As IEnumerable(Of PropertyInfo) = From ip As PropertyInfo In pinfs Order By Name Where ip.CanWrite Select ip

                Dim pinames As New List(Of String)
                Dim vals As New List(Of Object)

                For Each pinfo In props
                    pinames.Add(pinfo.Name)
                    vals.Add(pinfo.GetValue(element, Nothing))
                Next

                _selectedItemPrestates.Add(New PropertyStateMomento(element, CurrentInkCanvas, pinames.ToArray, vals.ToArray, Nothing))

                'Add the angle pre-state
                _selectedItemPrestates.Add(New PropertyStateMomento(element.RenderTransform, element, {"Angle"}, {CType(element.RenderTransform, System.Windows.Media.RotateTransform).Angle}, Nothing))

                If TypeOf element Is MapLabel Then CType(element, MapLabel).EnterSelectMode()

                _mainpulatorsContainer.Children.Add(placeableMapItem)

                placeableMapItem.UpdateLayout()

            Next

            For Each inkStroke As Stroke In CurrentInkCanvas.GetSelectedStrokes

                Dim placeableMapItem As PlaceableMapItem = CreateInkPlaceableMapItem(inkStroke)

                Canvas.SetTop(placeableMapItem, inkStroke.GetBounds.TopLeft.Y)
                Canvas.SetLeft(placeableMapItem, inkStroke.GetBounds.TopLeft.X)

                placeableMapItem.Visibility = Visibility.Visible

                ' The clone holds the stroke as it was before editing; ClearSelection and
                ' RestoreState swap whole strokes rather than changing their properties.
                _selectedItemPrestates.Add(New PropertyStateMomento(inkStroke, CurrentInkCanvas, {"Stroke"}, {inkStroke.Clone}, Nothing))

                _mainpulatorsContainer.Children.Add(placeableMapItem)

                placeableMapItem.UpdateLayout()

            Next

        End If

        'Adjust any text elemenst after a move event
        For Each m As PlaceableMapItem In _mainpulatorsContainer.Children
            m.AdjustTextElement()
        Next

        CurrentInkCanvas.Select(New List(Of UIElement))

        ' The layer stops taking hits, so clicks fall through to the manipulators until
        ' MainpulatorsContainer_MouseLeftButtonUp turns it back on.
        CurrentInkCanvas.IsHitTestVisible = False

        ' While manipulators exist, the overlay shares the current layer's Z-index; otherwise it
        ' goes back to 0.
        _mainpulatorsContainer.SetValue(Canvas.ZIndexProperty, If(_mainpulatorsContainer.Children.Count > 0, CurrentInkCanvas.GetValue(Canvas.ZIndexProperty), 0))

    End Sub

    ''' <summary>
    ''' Wraps an element in a manipulator sized to its rendered size. The manipulator remembers the
    ''' source canvas, copies the rotation angle (except for a MapLabel) and forwards FormatCopied
    ''' to this template; ClearSelection removes that handler.
    ''' </summary>
    Private Function CreatePlaceableMapItem(ByVal element As FrameworkElement) As PlaceableMapItem

        Dim curItem As New PlaceableMapItem

        'Set the original parent of the selected item
        curItem.SelectedItemParent = CurrentInkCanvas

        curItem.SelectedItem = element
        curItem.Height = element.ActualHeight
        curItem.Width = element.ActualWidth

        Dim angle As Double = 0

        'Set up a rotate transform if not already present
        If element.RenderTransform Is Nothing OrElse element.RenderTransform.GetType IsNot GetType(Media.RotateTransform) Then
            element.RenderTransform = New Media.RotateTransform()
            element.RenderTransformOrigin = New Point(0.5, 0.5)
        End If

        If element.GetType IsNot GetType(MapLabel) Then

            angle = CType(element.RenderTransform, Media.RotateTransform).Angle
            curItem.RotateAngle = angle

        End If

        AddHandler curItem.FormatCopied, AddressOf FormatCopied


        Return curItem

    End Function

    ''' <summary>
    ''' Ink strokes have no ActualWidth or ActualHeight, so the manipulator takes its size from the
    ''' stroke's bounds: height is bottom minus top and width is right minus left.
    ''' </summary>
    Private Function CreateInkPlaceableMapItem(ByVal element As Stroke) As PlaceableMapItem

        Dim curItem As New PlaceableMapItem

        'Set the original parent of the selected item
        curItem.SelectedItemParent = CurrentInkCanvas

        curItem.SelectedItem = element
        curItem.Height = element.GetBounds.BottomLeft.Y - element.GetBounds.TopLeft.Y
        curItem.Width = element.GetBounds.TopRight.X - element.GetBounds.TopLeft.X


        AddHandler curItem.FormatCopied, AddressOf FormatCopied

        Return curItem

    End Function

    ''' <summary>
    ''' Selecting on the current canvas raises SelectionChanged, which builds the manipulators; the
    ''' element also becomes the focused element of this control's focus scope.
    ''' </summary>
    Protected Sub SelectElement(ByVal element As UIElement)

        Dim selectedObjects As New List(Of UIElement)
        selectedObjects.Add(element)
        Me.CurrentInkCanvas.Select(selectedObjects)

        FocusManager.SetFocusedElement(Me, element)

    End Sub

    ''' <summary>
    ''' The list must contain at least one element, because its first item receives focus.
    ''' </summary>
    Protected Sub SelectElements(ByVal elementsToSelect As List(Of UIElement))

        Me.CurrentInkCanvas.Select(elementsToSelect)

        FocusManager.SetFocusedElement(Me, elementsToSelect(0))

    End Sub

    'Removes all generated manipulators
    Protected Sub ClearSelection()

        ' Commits the current selection into undo history: it compares each manipulator's item
        ' with the snapshots taken in Template_SelectionChanged, collects the changes into one
        ' entry, then detaches and removes every manipulator and resets the overlay Z-index.
        ThumbGroup.DetachAllGroupedThumbs()

        'Make note of the previous device width and height for use in the next item to be selected
        If Layer = EditorLayer.Device And _mainpulatorsContainer.Children.Count = 1 Then

            Dim p As PlaceableMapItem = _mainpulatorsContainer.Children(0)

            'Hold onto the last selected item dimensions if a site is selected
            If Not p.SelectedItem Is Nothing AndAlso p.SelectedItem.GetType.IsSubclassOf(GetType(AuroraDeviceStatus)) Then
                _previousDeviceHeight = p.Height
                _previousDeviceWidth = p.Width
                _previousDeviceAngle = p.RotateAngle

            End If
            RemoveHandler p.FormatCopied, AddressOf FormatCopied

        End If

        'Create a list of primary state properties
        Dim originalPropertyStates As New List(Of PropertyStateMomento)

        For Each placeableMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

            'Grab the object
            Dim obj As Object = placeableMapItem.SelectedItem

            RemoveHandler placeableMapItem.FormatCopied, AddressOf FormatCopied

            'If object does have a value then try and grab the selected maplabel if there is one
            If obj Is Nothing Then
                obj = placeableMapItem.SelectedMapLabel
                If Not obj Is Nothing Then CType(obj, MapLabel).LeaveSelectMode()
            End If

            'If object still does not have a value then set the primary state
            If obj IsNot Nothing AndAlso Not TypeOf obj Is Stroke Then

                'Only check for changes if there are items in the original state list
                If Not _selectedItemPrestates Is Nothing AndAlso _selectedItemPrestates.Count > 0 Then

                    ' A deferred query, run in the loop below before the snapshot list is cleared
                    ' at the end; the angle snapshot is keyed on the RenderTransform, so it is not
                    ' matched here.
                    Dim effectedPreStatesWithoutAngle = From prestate As PropertyStateMomento In _selectedItemPrestates Where Equals(prestate.ObjectEffected, obj)

                    ' First throws when no match exists, so this depends on SelectionChanged
                    ' having recorded an angle snapshot for every selected element.
                    Dim rotatePrestate As PropertyStateMomento = _selectedItemPrestates.First(Function(pstate) Equals(pstate.ObjectEffected, obj.RenderTransform))

                    If Not rotatePrestate Is Nothing Then

                        ' A changed angle is recorded on the device itself for AuroraDeviceStatus
                        ' types, because RestoreState turns the device through ChangeRotation, and
                        ' on the RotateTransform for everything else, whose Angle is then set by
                        ' reflection.
                        If rotatePrestate.OriginalValues(0) <> CType(obj.RenderTransform, System.Windows.Media.RotateTransform).Angle Then

                            If obj.GetType.IsSubclassOf(GetType(AuroraDeviceStatus)) Then
                                originalPropertyStates.Add(New PropertyStateMomento(obj, Nothing, rotatePrestate.PropertyNames, rotatePrestate.OriginalValues, {CType(obj.RenderTransform, System.Windows.Media.RotateTransform).Angle}))
                            Else
                                originalPropertyStates.Add(New PropertyStateMomento(obj.RenderTransform, Nothing, rotatePrestate.PropertyNames, rotatePrestate.OriginalValues, {CType(obj.RenderTransform, System.Windows.Media.RotateTransform).Angle}))
                            End If

                        End If

                    End If


                    'Only try and add the rest of the peroperty values if changes has been made (there is element in the prestates list)
                    If Not effectedPreStatesWithoutAngle Is Nothing AndAlso effectedPreStatesWithoutAngle.Count > 0 Then

                        For Each propPreValue In effectedPreStatesWithoutAngle

                            If propPreValue.PropertyNames.Count > 0 Then

                                'When checking for a change in the selected item...
                                '1) Check to see if Top changed
                                '2) Only add prestate for selected item if a change in the  top has occured

                                If propPreValue.PropertyNames(0) = "Top" Then

                                    Dim curTop As Double
                                    Dim curLeft As Double

                                    If Not TypeOf obj Is Ink.Stroke Then
                                        curTop = InkCanvas.GetTop(obj)
                                        curLeft = InkCanvas.GetLeft(obj)
                                    Else
                                        curTop = CType(obj, Ink.Stroke).GetBounds.TopLeft.Y
                                        curLeft = CType(obj, Ink.Stroke).GetBounds.TopLeft.X
                                    End If

                                    ' Records position only when it moved; a snapshot of (100, 50)
                                    ' with the element now at (120, 50) yields old {100, 50} and
                                    ' new {120, 50} under the names {Top, Left}.
                                    If propPreValue.OriginalValues(0) <> curTop Or propPreValue.OriginalValues(1) <> curLeft Then
                                        'Add the original maplink prestate to the master state list
                                        originalPropertyStates.Add(New PropertyStateMomento(obj, propPreValue.Parent, propPreValue.PropertyNames, propPreValue.OriginalValues, {curTop, curLeft}))
                                    End If

                                    'Check for the rotation angle property
                                ElseIf propPreValue.PropertyNames(0) = "Angle" Then

                                    If propPreValue.OriginalValues(0) <> placeableMapItem.RotateAngle Then
                                        'Add the original maplink prestate to the master state list
                                        originalPropertyStates.Add(New PropertyStateMomento(obj, Nothing, {"Angle"}, propPreValue.OriginalValues, {placeableMapItem.RotateAngle}))
                                    End If

                                Else

                                    ' Compares each snapshotted property with its live value,
                                    ' using the shared index to pair names with original values.
                                    ' IsHitTestVisible is left out of undo.
                                    Dim tempPropertyStateArrayCount As Integer = 0

                                    Dim tempPropertyStateUndoOldValueList As New List(Of Object)
                                    Dim tempPropertyStateUndoNewValueList As New List(Of Object)
                                    Dim tempPropertyStateUndoNameList As New List(Of String)

                                    For Each propName As String In propPreValue.PropertyNames

                                        If propName <> "IsHitTestVisible" Then

                                            Dim preCPropValue As Object = propPreValue.OriginalValues(tempPropertyStateArrayCount)
                                            Dim preCPostValue As Object = obj.GetType.GetProperty(propName).GetValue(obj, Nothing)

                                            ' A change is a non-null pair that is not Equals, or a
                                            ' value that went to or from Nothing. Types that
                                            ' compare by reference, such as a newly created brush,
                                            ' count as changed even if they look the same.
                                            If ((preCPropValue IsNot Nothing AndAlso preCPostValue IsNot Nothing AndAlso Not preCPropValue.Equals(preCPostValue)) OrElse (preCPropValue IsNot Nothing And preCPostValue Is Nothing)) _
                                            OrElse preCPropValue Is Nothing And preCPostValue IsNot Nothing Then

                                                tempPropertyStateUndoNameList.Add(propName)
                                                tempPropertyStateUndoOldValueList.Add(preCPropValue)
                                                tempPropertyStateUndoNewValueList.Add(preCPostValue)

                                            End If

                                        End If

                                        tempPropertyStateArrayCount += 1

                                    Next

                                    'Add the original prestate to the master state list
                                    If tempPropertyStateUndoNameList.Count > 0 Then originalPropertyStates.Add(New PropertyStateMomento(obj, propPreValue.Parent, tempPropertyStateUndoNameList.ToArray, tempPropertyStateUndoOldValueList.ToArray, tempPropertyStateUndoNewValueList.ToArray))

                                End If

                            End If

                        Next

                    End If

                End If

            Else

                If Not obj Is Nothing Then

                    'Only check for changes if there are items in the original state list
                    If Not _selectedItemPrestates Is Nothing AndAlso _selectedItemPrestates.Count > 0 Then

                        ' Strokes are always recorded on deselection, as a swap from the snapshot
                        ' clone to a fresh clone of the current stroke, whether or not they
                        ' changed.
                        Dim effectedPreState As PropertyStateMomento = _selectedItemPrestates.First(Function(pstate) Equals(pstate.ObjectEffected, obj))

                        If Not effectedPreState Is Nothing Then

                            'Add the original maplink prestate to the master state list
                            originalPropertyStates.Add(New PropertyStateMomento(obj, effectedPreState.Parent, {"Stroke"}, effectedPreState.OriginalValues.ToArray, {(CType(obj, Ink.Stroke)).Clone}))

                        End If

                    End If

                End If

            End If

            placeableMapItem.Detach()

        Next

        ' All changes of one selection form a single undo step; nothing is recorded when nothing
        ' changed.
        If originalPropertyStates.Count > 0 Then stateWatcher.Add(originalPropertyStates.ToArray)

        If Not _selectedItemPrestates Is Nothing Then _selectedItemPrestates.Clear()

        _mainpulatorsContainer.Children.Clear()

        _mainpulatorsContainer.SetValue(Canvas.ZIndexProperty, 0)

    End Sub

#End Region

#Region " Property state management "

    ''' <summary>
    ''' StateManager calls Undoer or Redoer with the momento to replay.
    ''' </summary>
    Protected stateWatcher As New StateManager(AddressOf Undoer, AddressOf Redoer)

    ''' <summary>
    ''' Supports a property state pre-storage for use in the state restore aspect of this class.
    ''' </summary>
    Private _selectedItemPrestates As List(Of PropertyStateMomento)

    ''' <summary>
    ''' Event argument objects are created once and reused for every notification.
    ''' </summary>
    Private TemplateNameChangedEventArgs As New PropertyChangedEventArgs("TemplateName")
    Private LayerChangedEventArgs As New PropertyChangedEventArgs("Layer")
    Private ModeChangedEventArgs As New PropertyChangedEventArgs("Mode")
    Private EditorLayerChangedEventArgs As New PropertyChangedEventArgs("EditorLayer")
    Private ZoomThresholdChangedEventArgs As New PropertyChangedEventArgs("ZoomThreshold")
    Private ZoomEnabledChangedEventArgs As New PropertyChangedEventArgs("ZoomEnabled")
    Private CanUndoChangedEventArgs As New PropertyChangedEventArgs("CanUndo")
    Private CanRedoChangedEventArgs As New PropertyChangedEventArgs("CanRedo")
    Private SnapToGridChangedEventArgs As New PropertyChangedEventArgs("SnapToGrid")
    Private ShowGridChangedEventArgs As New PropertyChangedEventArgs("ShowGrid")

    Private BackgroundBrushEventArgs As New PropertyChangedEventArgs("BackgroundBrush")
    Private HorizontalTextAlignmentEventArgs As New PropertyChangedEventArgs("HorizontalTextAlignment")
    Private VerticalTextAlignmentEventArgs As New PropertyChangedEventArgs("VerticalTextAlignment")

    Private Sub Undoer(e As StateMomentoEventArgs)

        RestoreState(e.StateMomento.PropertyStates, True)

    End Sub

    Private Sub Redoer(ByVal e As StateMomentoEventArgs)

        RestoreState(e.StateMomento.PropertyStates, False)

    End Sub

    ''' <summary>
    ''' Applies the values stored in a set of momentos. Undo applies OriginalValues and redo applies
    ''' NewValues; both paths put the values to apply in oldValues. The selection is committed and
    ''' cleared first, so no manipulator holds an element whose state is about to change.
    ''' </summary>
    Private Sub RestoreState(propertyStates As PropertyStateMomento(), undo As Boolean)
        Dim oldValues As Object()
        Dim newValues As Object()

        'Clear the current selection
        ClearSelection()

        For Each pstate As PropertyStateMomento In propertyStates

            If undo Then
                oldValues = pstate.OriginalValues
                newValues = pstate.NewValues
            Else
                newValues = pstate.OriginalValues
                oldValues = pstate.NewValues
            End If


            If Not pstate Is Nothing AndAlso Not pstate.ObjectEffected Is Nothing Then

                Dim left As Double = 0.0
                Dim top As Double = 0.0

                Dim newRct As New Rect(0, 0, 0, 0)
                Dim oldRct As New Rect(0, 0, 0, 0)

                For i As Integer = 0 To pstate.PropertyNames.Length - 1

                    Dim propToRestore As String = pstate.PropertyNames(i)

                    Select Case propToRestore

                        ' A Created record is undone by removing the object from its parent canvas
                        ' and redone by adding it back, using Strokes for ink and Children for
                        ' elements; the Contains tests keep stroke changes from repeating.
                        Case "Created"

                            If Not pstate.Parent Is Nothing AndAlso TypeOf pstate.Parent Is InkCanvas Then
                                If Not TypeOf pstate.ObjectEffected Is Stroke Then
                                    If undo Then
                                        CType(pstate.Parent, InkCanvas).Children.Remove(pstate.ObjectEffected)
                                    Else
                                        CType(pstate.Parent, InkCanvas).Children.Add(pstate.ObjectEffected)
                                    End If
                                Else

                                    Dim thisStroke As Stroke = CType(pstate.ObjectEffected, Stroke)

                                    If undo Then
                                        If CType(pstate.Parent, InkCanvas).Strokes.Contains(thisStroke) Then CType(pstate.Parent, InkCanvas).Strokes.Remove(thisStroke)
                                    Else
                                        If Not CType(pstate.Parent, InkCanvas).Strokes.Contains(thisStroke) Then CType(pstate.Parent, InkCanvas).Strokes.Add(thisStroke)
                                    End If

                                End If


                            End If


                        ' Deleted is the mirror of Created: undo adds the object back and redo
                        ' removes it again.
                        Case "Deleted"

                            If Not pstate.Parent Is Nothing AndAlso TypeOf pstate.Parent Is InkCanvas Then
                                If Not TypeOf pstate.ObjectEffected Is Stroke Then
                                    If undo Then
                                        CType(pstate.Parent, InkCanvas).Children.Add(pstate.ObjectEffected)
                                    Else
                                        CType(pstate.Parent, InkCanvas).Children.Remove(pstate.ObjectEffected)
                                    End If
                                Else

                                    Dim thisStroke As Stroke = CType(pstate.ObjectEffected, Stroke)

                                    If undo Then
                                        If Not CType(pstate.Parent, InkCanvas).Strokes.Contains(thisStroke) Then CType(pstate.Parent, InkCanvas).Strokes.Add(thisStroke)
                                    Else
                                        If CType(pstate.Parent, InkCanvas).Strokes.Contains(thisStroke) Then CType(pstate.Parent, InkCanvas).Strokes.Remove(thisStroke)
                                    End If

                                End If


                            End If

                        ' Elements are positioned through InkCanvas attached properties; strokes
                        ' have no position of their own, so MoveInkThumb moves their points to the
                        ' stored coordinate.
                        Case "Left"

                            If Not TypeOf pstate.ObjectEffected Is Ink.Stroke Then
                                InkCanvas.SetLeft(pstate.ObjectEffected, oldValues(i))
                            Else
                                MoveInkThumb.MoveStrokeAlongX(pstate.ObjectEffected, oldValues(i))
                            End If

                        Case "Top"

                            If Not TypeOf pstate.ObjectEffected Is Ink.Stroke Then
                                InkCanvas.SetTop(pstate.ObjectEffected, oldValues(i))
                            Else
                                MoveInkThumb.MoveStrokeAlongY(pstate.ObjectEffected, oldValues(i))
                            End If

                        ' The target must be a CardTemplateSiteList; otherwise Exit Sub leaves
                        ' RestoreState entirely and the remaining records are not applied. The
                        ' site is taken from the first stored original value, or failing that from
                        ' the first new value.
                        Case "SiteAdded"

                            Dim effectedSites As CardTemplateSiteList = TryCast(pstate.ObjectEffected, CardTemplateSiteList)

                            If effectedSites Is Nothing Then Exit Sub

                            Dim siteForChange As Site = Nothing

                            If Not oldValues Is Nothing AndAlso oldValues.Count > 0 Then
                                siteForChange = TryCast(oldValues(0), Site)
                            End If

                            If siteForChange Is Nothing Then
                                If Not newValues Is Nothing AndAlso newValues.Count > 0 Then

                                    siteForChange = TryCast(newValues(0), Site)

                                End If
                            End If

                            If Not effectedSites Is Nothing And Not siteForChange Is Nothing Then

                                If undo Then
                                    If effectedSites.Contains(siteForChange) Then effectedSites.Remove(siteForChange)
                                Else
                                    If Not effectedSites.Contains(siteForChange) Then effectedSites.Add(siteForChange)
                                End If
                            End If

                        Case "SiteRemoved"

                            Dim effectedSites As CardTemplateSiteList = TryCast(pstate.ObjectEffected, CardTemplateSiteList)

                            If effectedSites Is Nothing Then Exit Sub

                            Dim siteForChange As Site = Nothing

                            If Not oldValues Is Nothing AndAlso oldValues.Count > 0 Then
                                siteForChange = TryCast(oldValues(0), Site)
                            End If

                            If siteForChange Is Nothing Then
                                If Not newValues Is Nothing AndAlso newValues.Count > 0 Then

                                    siteForChange = TryCast(newValues(0), Site)

                                End If
                            End If

                            If Not effectedSites Is Nothing And Not siteForChange Is Nothing Then

                                If undo Then
                                    If Not effectedSites.Contains(siteForChange) Then effectedSites.Add(siteForChange)
                                Else
                                    If effectedSites.Contains(siteForChange) Then effectedSites.Remove(siteForChange)
                                End If
                            End If

                        ' The stored value array itself must be a Site() for the cast to work;
                        ' each listed site is removed on undo and added on redo, with Contains
                        ' tests against duplicates.
                        Case "SitesAdded"

                            Dim effectedSites As CardTemplateSiteList = TryCast(pstate.ObjectEffected, CardTemplateSiteList)

                            If effectedSites Is Nothing Then Exit Sub

                            Dim sitesForChange() As Site = Nothing

                            If Not oldValues Is Nothing AndAlso oldValues.Count > 0 Then
                                sitesForChange = TryCast(oldValues, Site())
                            End If

                            If sitesForChange Is Nothing Then
                                If Not newValues Is Nothing AndAlso newValues.Count > 0 Then

                                    sitesForChange = TryCast(newValues, Site())

                                End If
                            End If

                            If Not effectedSites Is Nothing And Not sitesForChange Is Nothing Then

                                If undo Then
                                    For Each sfc As Site In sitesForChange
                                        If effectedSites.Contains(sfc) Then effectedSites.Remove(sfc)
                                    Next
                                Else
                                    For Each sfc As Site In sitesForChange
                                        If Not effectedSites.Contains(sfc) Then effectedSites.Add(sfc)
                                    Next
                                End If
                            End If

                        ' Mirror of SitesAdded: undo adds the sites back and redo removes them.
                        Case "SitesRemoved"

                            Dim effectedSites As CardTemplateSiteList = TryCast(pstate.ObjectEffected, CardTemplateSiteList)

                            If effectedSites Is Nothing Then Exit Sub

                            Dim sitesforChange() As Site = Nothing

                            If Not oldValues Is Nothing AndAlso oldValues.Count > 0 Then
                                sitesforChange = TryCast(oldValues, Site())
                            End If

                            If sitesforChange Is Nothing Then
                                If Not newValues Is Nothing AndAlso newValues.Count > 0 Then

                                    sitesforChange = TryCast(newValues, Site())

                                End If
                            End If

                            If Not effectedSites Is Nothing And Not sitesforChange Is Nothing Then

                                If undo Then
                                    For Each sfc As Site In sitesforChange
                                        If Not effectedSites.Contains(sfc) Then effectedSites.Add(sfc)
                                    Next
                                Else
                                    For Each sfc As Site In sitesforChange
                                        If effectedSites.Contains(sfc) Then effectedSites.Remove(sfc)
                                    Next
                                End If
                            End If

                        ' Any other name is set by reflection, looking first at public properties
                        ' and then at non-public instance ones, which reaches Protected members
                        ' such as TemplateBackground.
                        Case Else

                            Dim tmpProp As Reflection.PropertyInfo() = Nothing

                            If Not TypeOf pstate.ObjectEffected Is Ink.Stroke Then
                                tmpProp = pstate.ObjectEffected.GetType.GetProperties
                            Else
                                tmpProp = CType(pstate.ObjectEffected, Ink.Stroke).DrawingAttributes.GetType.GetProperties
                            End If

                            Dim propToSet As PropertyInfo = tmpProp.FirstOrDefault(Function(pinfo) pinfo.Name = propToRestore)

                            If propToSet Is Nothing AndAlso Not TypeOf pstate.ObjectEffected Is Ink.Stroke Then propToSet = pstate.ObjectEffected.GetType.GetProperty(propToRestore, BindingFlags.Instance Or BindingFlags.NonPublic)

                            If Not TypeOf pstate.ObjectEffected Is Ink.Stroke Then

                                ' Angles of AuroraDeviceStatus types are applied both to the
                                ' RotateTransform and through ChangeRotation; everything else is
                                ' set through the property found above.
                                If propToRestore <> "Angle" OrElse Not pstate.ObjectEffected.GetType.IsSubclassOf(GetType(AuroraDeviceStatus)) Then
                                    If Not propToSet Is Nothing Then propToSet.SetValue(pstate.ObjectEffected, oldValues(i), Nothing)

                                Else

                                    CType(pstate.ObjectEffected.RenderTransform, System.Windows.Media.RotateTransform).Angle = oldValues(i)
                                    CType(pstate.ObjectEffected, AuroraDeviceStatus).ChangeRotation(oldValues(i))

                                End If
                            Else

                                ' Strokes are restored by swapping objects: the stored clone
                                ' replaces the stroke on its canvas, and every momento in both
                                ' stacks that pointed at the old stroke is pointed at the clone.
                                ' After undoing a stroke S back to its snapshot C0, later records
                                ' refer to C0, which is now the stroke on the canvas.
                                Dim originalItem As Stroke = pstate.ObjectEffected
                                Dim newItem As Stroke = oldValues(i)
                                Dim effectedInkCanvas As InkCanvas = CType(pstate.Parent, InkCanvas)

                                If effectedInkCanvas.Strokes.Contains(originalItem) Then effectedInkCanvas.Strokes.Remove(originalItem)
                                If Not effectedInkCanvas.Strokes.Contains(newItem) Then effectedInkCanvas.Strokes.Add(newItem)

                                Dim undoProps = From stMomento In stateWatcher.UndoItems, s In stMomento.PropertyStates Where Equals(s.ObjectEffected, originalItem) Select s

                                Dim redoProps = From stMomento In stateWatcher.RedoItems, s In stMomento.PropertyStates Where Equals(s.ObjectEffected, originalItem) Select s


                                If Not undoProps Is Nothing AndAlso undoProps.Count > 0 Then
                                    For Each stVal In undoProps
                                        stVal.ObjectEffected = newItem
                                    Next
                                End If

                                If Not redoProps Is Nothing AndAlso redoProps.Count > 0 Then
                                    For Each stVal In redoProps
                                        stVal.ObjectEffected = newItem
                                    Next
                                End If

                            End If


                    End Select

                Next

                ' Forces a repaint, since values set through reflection may not otherwise
                ' invalidate the element's rendering.
                If TypeOf pstate.ObjectEffected Is FrameworkElement Then CType(pstate.ObjectEffected, FrameworkElement).InvalidateVisual()

            End If

        Next

    End Sub

#End Region

#Region " Object state management "

    ''' <summary>
    ''' A click released on the manipulator overlay ends the selection: changes are committed, the
    ''' layer takes hits again, and its editing mode is restored to match Mode, as in
    ''' ModeChangedHandler.
    ''' </summary>
    Private Sub MainpulatorsContainer_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        ClearSelection()

        CurrentInkCanvas.IsHitTestVisible = True
        CurrentInkCanvas.EditingMode = InkCanvasEditingMode.None

        Select Case Mode

            Case EditorMode.Pencil, EditorMode.LineMode, EditorMode.ContinuousLine

                If Mode = EditorMode.Pencil Then CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Ink

            Case EditorMode.SelectBackground, EditorMode.SelectTextElements, EditorMode.SelectDevices
                CurrentInkCanvas.EditingMode = InkCanvasEditingMode.Select

        End Select

    End Sub


#End Region

#Region " Zoom management "

    Private Sub TemplateScrollViewer_PreviewMouseWheel(ByVal sender As Object, ByVal e As System.Windows.Input.MouseWheelEventArgs)

        If ZoomEnabled Then

            ' Only Ctrl+wheel zooms. The wheel delta's sign picks the direction, and marking the
            ' event handled stops the ScrollViewer from also scrolling.
            If Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl) Then

                'Store the point at which this was initiated.
                _centerOfZoom = Mouse.GetPosition(_root)

                PerformZoom(e.Delta)

                e.Handled = True

            End If

        End If

    End Sub

    ''' <summary>
    ''' Applies the zoom to both axes and drops any pending centre. When zooming is disabled, any
    ''' value other than 1 is set back to 1.0; that nested change re-enters here and stops because
    ''' the value is then 1.
    ''' </summary>
    Private Shared Sub ZoomChangedHandler(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        Dim curTemplate As AuroraTemplate = CType(sender, AuroraTemplate)

        If curTemplate.ZoomEnabled Then
            curTemplate._scaleTransformer.ScaleX = e.NewValue
            curTemplate._scaleTransformer.ScaleY = e.NewValue

            curTemplate._centerOfZoom = Nothing
        Else

            If e.NewValue <> 1 Then curTemplate.Zoom = 1.0

        End If

    End Sub

    ''' <summary>
    ''' Steps the zoom by _zoomMagnification. A scale of 0 is replaced by 0.2 when zooming out or
    ''' 1.2 when zooming in. A result outside 0.2 to 2.0 leaves the zoom unchanged; for example,
    ''' zooming out from 0.2 gives 0.0 and is rejected.
    ''' </summary>
    Private Sub PerformZoom(ByVal delta As Integer)

        If ZoomEnabled Then

            Dim x As Double
            Dim y As Double

            If _scaleTransformer.ScaleX = 0 Then
                If delta < 0 Then
                    x = _zoomMagnification
                    y = _zoomMagnification
                Else
                    x = 1.0 + _zoomMagnification
                    y = 1.0 + _zoomMagnification
                End If
            Else

                If delta < 0 Then

                    x = _scaleTransformer.ScaleX - _zoomMagnification
                    y = _scaleTransformer.ScaleY - _zoomMagnification

                Else

                    x = _scaleTransformer.ScaleX + _zoomMagnification
                    y = _scaleTransformer.ScaleY + _zoomMagnification

                End If
            End If


            If Not _scaleTransformer Is Nothing And x >= _zoomMagnification And x <= MaxZoomInValue Then

                'Round off
                Dim rdoff As Double = Math.Round(x * 100)
                x = rdoff / 100
                y = rdoff / 100

                Zoom = x

                'Find current center point of the template scrollviewer (center of scrollable area)
                Dim basePoint As New Point(_templateScrollViewer.ViewportWidth / 2, _templateScrollViewer.ViewportHeight / 2)

                ' Set after Zoom, because the zoom change handler clears the centre; the later
                ' scroll correction therefore uses the viewport centre, which replaces the pointer
                ' position stored by the wheel handler.
                _centerOfZoom = _templateScrollViewer.TranslatePoint(basePoint, _root)

            End If

        End If

    End Sub

    ''' <summary>
    ''' After a zoom changes the scroll extent, scrolls by the gap between the pointer and the
    ''' stored centre, scaled by extent over actual size. For example, with ActualWidth 1000, an
    ''' extent of 1500 and the pointer 40 units right of the centre, the horizontal offset grows by
    ''' 60. The centre is then cleared, so only the first extent change is handled.
    ''' </summary>
    Private Sub TemplateScrollViewer_ScrollChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.ScrollChangedEventArgs)

        Dim extentChanged As Boolean = e.ExtentHeightChange <> 0 OrElse e.ExtentWidthChange <> 0

        If extentChanged And _centerOfZoom.HasValue Then

            ' A growing extent height is taken to mean a zoom in; this is what the
            ' TemplateZoomedIn event reports.
            Dim zoomInEventOccured As Boolean = e.ExtentHeightChange > 0

            Dim curMousePoint As New Nullable(Of Point)

            curMousePoint = Mouse.GetPosition(_root)

            Dim xPosOffsetInItemCreatedSpace As Double = curMousePoint.Value.X - _centerOfZoom.Value.X
            Dim yPosOffsetInItemCreatedSpace As Double = curMousePoint.Value.Y - _centerOfZoom.Value.Y

            'Scroll horizontally
            Dim xPosOffsetInItemSpace As Double = _templateScrollViewer.HorizontalOffset + (xPosOffsetInItemCreatedSpace * (e.ExtentWidth / _root.ActualWidth))
            Dim yPosOffsetInItemSpace As Double = _templateScrollViewer.VerticalOffset + (yPosOffsetInItemCreatedSpace * (e.ExtentHeight / _root.ActualHeight))

            ' Skips scrolling when an offset is NaN, for example 0 × infinity when the root has no
            ' actual size yet and the pointer sits on the centre.
            If Not Double.IsNaN(xPosOffsetInItemSpace) AndAlso Not Double.IsNaN(yPosOffsetInItemSpace) Then

                _templateScrollViewer.ScrollToHorizontalOffset(xPosOffsetInItemSpace)
                _templateScrollViewer.ScrollToVerticalOffset(yPosOffsetInItemSpace)

            End If

            If [ReadOnly] Then RaiseEvent TemplateZoomedIn(Me, New ZoomEventArgs(zoomInEventOccured))

            _centerOfZoom = Nothing

        End If

    End Sub



#End Region

#Region " Special key detection "

    Private Sub AuroraTemplate_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyUp

        If e.Key = Key.Delete Then

            ' Delete removes every wrapped item: map links are announced through MapLinkDeleted,
            ' each item is recorded as Deleted on the current canvas and then detached and
            ' deleted. A manipulator with no SelectedItem records Nothing, which RestoreState
            ' skips.
            For Each pMapItem As PlaceableMapItem In _mainpulatorsContainer.Children

                If Not pMapItem.SelectedItem Is Nothing AndAlso pMapItem.SelectedItem.GetType Is GetType(MapLink) Then
                    RaiseEvent MapLinkDeleted(Me, (New MapLinkDeleteEventArgs(CType(pMapItem.SelectedItem, MapLink))))
                End If

                stateWatcher.Add(pMapItem.SelectedItem, CurrentInkCanvas, {"Deleted"}, Nothing, Nothing)

                pMapItem.DetachAndDelete()

            Next

            _mainpulatorsContainer.Children.Clear()

            e.Handled = True

        ElseIf e.Key = Key.OemPlus Or e.Key = Key.Add Then

            IncreaseZoom()
            e.Handled = True


        ElseIf e.Key = Key.OemMinus Or e.Key = Key.Subtract Then

            DecreaseZoom()
            e.Handled = True

        ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Z Then

            stateWatcher.Undo()
            e.Handled = True

        ElseIf (Keyboard.IsKeyDown(Key.RightCtrl) Or Keyboard.IsKeyDown(Key.LeftCtrl)) AndAlso e.Key = Key.Y Then

            stateWatcher.Redo()
            e.Handled = True

        End If

    End Sub

    ''' <summary>
    ''' Any property name other than "CanUndo" is reported as a CanRedo change.
    ''' </summary>
    Private Sub StateWatcherPropertyChanged(sender As Object, e As PropertyChangedEventArgs)

        If e.PropertyName = "CanUndo" Then
            RaisePropertyChanged(CanUndoChangedEventArgs)
        Else
            RaisePropertyChanged(CanRedoChangedEventArgs)
        End If

    End Sub

#End Region

#Region " INotifyPropertyChanged Implementation "

    ''' <summary>
    ''' Used to notify object of property change.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises an event upon the object's property having been changed.
    ''' </summary>
    Protected Sub RaisePropertyChanged(ByVal e As PropertyChangedEventArgs)
        ' Every notification of this class goes through this one method.
        RaiseEvent PropertyChanged(Me, e)
    End Sub

#End Region

End Class
