Option Explicit On
''' <summary>
''' Class that ends up being the template that placement adorners use.
''' The Template on this UserControl gets changed at runtime depending on the type of the SelectedItem
''' </summary>
''' 
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Ink
Imports System.Windows.Media

Public Class PlaceableMapItem
    Implements INotifyPropertyChanged
    Friend Event FormatCopied As EventHandler(Of TextFormatEventArgs)
    Private _selectedItem As Object
    Private originalHitTestVisibility As Boolean

    Public Property SelectedItemParent As InkCanvas

    Private templateEditorStyles As New ResourceDictionary

    Friend Property SelectedItem As Object
        Get
            Return _selectedItem
        End Get
        Set(value As Object)

            _selectedItem = value

            ' value must not be Nothing, because GetType on Nothing throws.
            If value.GetType Is GetType(System.Windows.Ink.Stroke) Then
                'user has selected something on the canvas
                Me.Template = DirectCast(templateEditorStyles.Item("PlacableInkItemTemplate"), System.Windows.Controls.ControlTemplate)
                Me.MinHeight = 1.0
                Me.MinWidth = 1.0
                ' With the menu disabled, bring forward, move back and copy format are unavailable
                ' while ink is selected.
                Me.ContextMenu.IsEnabled = False

            Else
                'other classes that get stuck in here
                'we need the control template
                Me.Template = DirectCast(templateEditorStyles.Item("PlacableItemTemplate"), System.Windows.Controls.ControlTemplate)
                AdjustStatusIndicatorControls()
                Me.ContextMenu.IsEnabled = True

            End If

        End Set

    End Property
    Friend ReadOnly Property SelectedMapLabel As MapLabel
        Get
            ' This returns Nothing when the border holds anything other than a MapLabel.
            Return TryCast(rootElement.Child, MapLabel)
        End Get
    End Property

    Private _rotateAngle As Double

    Friend Property RotateAngle As Double
        Get
            ' For ink the stored angle is returned; other items read the live transform, which the
            ' constructor makes a RotateTransform.
            If TypeOf SelectedItem Is System.Windows.Ink.Stroke Then
                Return _rotateAngle
            Else
                Return DirectCast(Me.RenderTransform, RotateTransform).Angle

            End If
        End Get
        Set(value As Double)
            If TypeOf SelectedItem Is System.Windows.Ink.Stroke Then
                _rotateAngle = value
            End If
            ' Setting the angle raises the transform's Changed event, which runs
            ' AdjustStatusIndicatorControls.
            DirectCast(Me.RenderTransform, RotateTransform).Angle = value
        End Set
    End Property

    Public Sub AdjustTextElement()
        'now that the controlled element is selected
        'we need to grab a child element from the composite object
        'and remove from it's parent

        If Not _selectedItem Is Nothing AndAlso _selectedItem.GetType Is GetType(MapLabel) Then

            'MapLabel object
            SelectedItemParent.Children.Remove(DirectCast(_selectedItem, UIElement))

            'set to select mode to make it draggable
            DirectCast(_selectedItem, MapLabel).EnterSelectMode()

            'add to adorner
            rootElement.Child = DirectCast(_selectedItem, UIElement)

            'we need to override the current map label state
            'so we can drag/resize the map label
            'make dragable so when in "adorner mode"
            'the adorner can "see" the underlying elements
            rootElement.IsHitTestVisible = True

            ' This is kept so Detach can restore it.
            originalHitTestVisibility = rootElement.Child.IsHitTestVisible
            rootElement.Child.IsHitTestVisible = True


            If _selectedItem.RenderTransform Is Nothing Or Not _selectedItem.RenderTransform.GetType Is GetType(RotateTransform) Then
                _selectedItem.RenderTransform = New RotateTransform
                _selectedItem.RenderTransformOrigin = New Point(0.5, 0.5)
            End If

            ' The label's own angle moves onto the adorner and the label is zeroed, so the
            ' rotation shows once. A label at 30° gives an adorner at 30° and a label at 0°.
            RotateAngle = DirectCast(_selectedItem.RenderTransform, RotateTransform).Angle

            DirectCast(_selectedItem.RenderTransform, RotateTransform).Angle = 0.0
            ' Clearing the explicit size lets the label size itself inside the adorner.
            _selectedItem.SetValue(FrameworkElement.WidthProperty, System.Windows.DependencyProperty.UnsetValue)
            _selectedItem.SetValue(FrameworkElement.HeightProperty, System.Windows.DependencyProperty.UnsetValue)

        End If

    End Sub

    Public Sub Detach()
        'take the underlying elements of the map
        'and out of the adorner and back to the canvas
        If Not rootElement.Child Is Nothing AndAlso rootElement.Child.GetType Is GetType(MapLabel) Then
            'map label object
            ApplyTransformationsToMapLabel()

            'this removes it from the placable item adorner
            'and resets the adorner element to allow it's properties to be viewed in other panes
            Dim placeableMapLabel As MapLabel = DirectCast(rootElement.Child, MapLabel)
            placeableMapLabel.IsHitTestVisible = originalHitTestVisibility
            rootElement.Child = Nothing
            SelectedItemParent.Children.Add(placeableMapLabel)


        End If

        ' After the label branch the child is Nothing, so this only restores a child that is not a
        ' label.
        If Not rootElement.Child Is Nothing Then rootElement.Child.IsHitTestVisible = originalHitTestVisibility

        _rotateAngle = 0.0
        SelectedItemParent = Nothing
        _selectedItem = Nothing

        Me.Template = Nothing

    End Sub

    ''' <summary>
    ''' In the cases where we get a Map Label
    '''  the map label need transforms applied BEFORE it gets removed
    '''  from the items controller
    ''' </summary>
    ''' <remarks></remarks>
    Protected Friend Sub ApplyTransformationsToMapLabel()

        Dim placeableMapLabel As MapLabel = DirectCast(rootElement.Child, MapLabel)

        'apply the transforms back to the object
        'RotateTransform
        placeableMapLabel.LeaveSelectMode()
        Dim originalAngle As Double = Me.RotateAngle
        ' The adorner angle is zeroed before its position is read below, so TranslatePoint gives
        ' the unrotated top-left; the label then turns about its own centre.
        Me.RotateAngle = 0

        If placeableMapLabel.RenderTransform Is Nothing Or Not placeableMapLabel.RenderTransform.GetType Is GetType(RotateTransform) Then
            placeableMapLabel.RenderTransform = New System.Windows.Media.RotateTransform
            placeableMapLabel.RenderTransformOrigin = New System.Windows.Point(0.5, 0.5)
        End If

        ' Example: an adorner turned 45° leaves the label at 45° and the adorner at 0°, so the
        ' rotation now lives on the label alone.
        DirectCast(placeableMapLabel.RenderTransform, RotateTransform).Angle = originalAngle

        'give it the same translate position on the canvas
        Dim physicalPosition As Point = New Point(0, 0)
        ' This maps the border's top-left into canvas coordinates, so the label lands where the
        ' adorner sits.
        physicalPosition = Me.rootElement.TranslatePoint(physicalPosition, SelectedItemParent)
        InkCanvas.SetLeft(placeableMapLabel, physicalPosition.X)
        InkCanvas.SetTop(placeableMapLabel, physicalPosition.Y)

    End Sub

    Public Sub DetachAndDelete()
        ' If no item is selected, the border's child is the one removed.
        Dim selectedObject As Object = GetControlledElement()
        If Not selectedObject.GetType() Is GetType(Stroke) Then
            'we want to remove the map label from all of the edit modes.
            SelectedItemParent.Children.Remove(DirectCast(selectedObject, UIElement))

        Else
            SelectedItemParent.Strokes.Remove(DirectCast(selectedObject, Stroke))
        End If
        ' The label is dropped from the border so the deleted label is not left held there.
        If Not rootElement.Child Is Nothing AndAlso rootElement.Child.GetType Is GetType(MapLabel) Then
            rootElement.Child = Nothing

        End If
        SelectedItemParent = Nothing
        _selectedItem = Nothing
        _rotateAngle = 0.0
        Me.Template = Nothing
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' OnOrientationChanged is attached to this RotateTransform instance, so putting a new
        ' RenderTransform on this control stops those updates.
        Me.RenderTransform = New RotateTransform
        Me.RenderTransformOrigin = New Point(0.5, 0.5)
        Me.MinHeight = 5.0
        Me.Width = 5.0
        ' The template keys used by SelectedItem must exist in this dictionary.
        templateEditorStyles.Source = New Uri("pack://application:,,,/Resources/Styles/TemplateEditorResources.xaml")

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.RenderTransform.Changed, AddressOf OnOrientationChanged
    End Sub

    Private Function GetControlledElement() As Object

        If Not _selectedItem Is Nothing Then
            Return _selectedItem
        Else
            Return rootElement.Child

        End If

    End Function

    Private Sub OnOrientationChanged(ByVal sender As Object, ByVal e As EventArgs)
        'whenever orientation changes
        'some of the status indicator controls need to change their properties
        AdjustStatusIndicatorControls()


    End Sub

    Private Sub AdjustStatusIndicatorControls()
        If Not TypeOf SelectedItem Is Stroke Then
            'a status ellipse and all of it's children must rotate to stay upright when the status light is dragged around the screen
            Dim statusDevice As AuroraDeviceStatus = TryCast(SelectedItem, AuroraDeviceStatus)

            If Not statusDevice Is Nothing Then 'need these values to cancel out to keep it rotated to it's original orientation.
                ' The device gets the adorner angle so it can turn the other way and stay upright.
                statusDevice.ChangeRotation(DirectCast(Me.RenderTransform, RotateTransform).Angle)
            Else
                Me.MinHeight = 2.0
                Me.MinWidth = 2.0

            End If

        Else

            ' For ink, the stored angle follows the current angle. Changes to 10
            ' and then 20 leave 20.
            _rotateAngle = DirectCast(Me.RenderTransform, RotateTransform).Angle

        End If


    End Sub

    ''' <summary>
    ''' This class forces it's DataContext
    '''  to support the raising of notifications that are known at
    '''  design time
    ''' </summary>
    ''' <remarks></remarks>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private CanvasLocationPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("CanvasLocation")
    Private RotationPropertyChangedEventArgs As PropertyChangedEventArgs = New PropertyChangedEventArgs("Rotation")

#Region "CONTEXT MENU"
    Private Sub bringForward_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not TypeOf SelectedItem Is Stroke Then
            ' ZIndex comes back boxed and is changed by late binding. The default of 0 becomes 1
            ' here.
            Dim zIndex As Object = SelectedItem.GetValue(System.Windows.Controls.Panel.ZIndexProperty)
            zIndex += 1
            SelectedItem.SetValue(System.Windows.Controls.Panel.ZIndexProperty, zIndex)
        End If
    End Sub

    Private Sub moveBack_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not TypeOf SelectedItem Is Stroke Then

            Dim zIndex As Object = SelectedItem.GetValue(System.Windows.Controls.Panel.ZIndexProperty)

            ' There is no lower bound, so 0 becomes -1.
            zIndex -= 1
            SelectedItem.SetValue(System.Windows.Controls.Panel.ZIndexProperty, zIndex)
        End If
    End Sub


#End Region

    Private Sub copyFormat_Click(sender As Object, e As System.Windows.RoutedEventArgs)
        If Not SelectedItem Is Nothing AndAlso ((TypeOf SelectedItem Is Stroke) Or (TypeOf SelectedItem Is Shapes.Shape) Or (SelectedItem.GetType.IsSubclassOf(GetType(Shapes.Shape))) Or (TypeOf SelectedItem Is System.Windows.Controls.ContentControl) Or (TypeOf SelectedItem Is MapLabel)) Then

            Dim formatArgs As New TextFormatEventArgs()

            If TypeOf SelectedItem Is Stroke Then
                'this may mean that we want to have a color alternate so the ink can be one color and the outline another. 
                formatArgs.Color1 = New SolidColorBrush(DirectCast(SelectedItem, Stroke).DrawingAttributes.Color)
                ' Ink thickness is taken from Height only; Width is not read.
                formatArgs.LineThickness = DirectCast(SelectedItem, Stroke).DrawingAttributes.Height

            ElseIf SelectedItem.GetType Is GetType(Shapes.Shape) Or SelectedItem.GetType.IsSubclassOf(GetType(Shapes.Shape)) Then
                'select the interior
                formatArgs.Color1 = DirectCast(DirectCast(SelectedItem, Shapes.Shape).Stroke, Media.SolidColorBrush)
                ' A brush that is not a SolidColorBrush throws InvalidCastException, while a
                ' Nothing brush passes through as Nothing.
                formatArgs.Color2 = DirectCast(DirectCast(SelectedItem, Shapes.Shape).Fill, Media.SolidColorBrush)
                formatArgs.LineThickness = DirectCast(SelectedItem, Shapes.Shape).StrokeThickness

            ElseIf TypeOf SelectedItem Is MapLink Then
                'special case to deal with map links holding shapes objects
                Dim ml As System.Windows.Controls.ContentControl = DirectCast(SelectedItem, System.Windows.Controls.ContentControl)
                ' A MapLink must hold a Shape as its content, or this cast throws.
                Dim shpObj As Shapes.Shape = DirectCast(ml.Content, Shapes.Shape)
                formatArgs.Color1 = DirectCast(shpObj.Stroke, Media.SolidColorBrush)
                formatArgs.Color2 = DirectCast(shpObj.Fill, Media.SolidColorBrush)
                formatArgs.LineThickness = shpObj.StrokeThickness
                'end special case
            ElseIf TypeOf SelectedItem Is System.Windows.Controls.ContentControl Then
                formatArgs.Color1 = DirectCast(DirectCast(SelectedItem, System.Windows.Controls.ContentControl).Foreground, Media.SolidColorBrush)
                formatArgs.Color2 = DirectCast(DirectCast(SelectedItem, System.Windows.Controls.ContentControl).Background, Media.SolidColorBrush)
                formatArgs.FontSize = DirectCast(SelectedItem, System.Windows.Controls.ContentControl).FontSize
                formatArgs.FontFamily = DirectCast(SelectedItem, System.Windows.Controls.ContentControl).FontFamily
                formatArgs.FontWeight = DirectCast(SelectedItem, System.Windows.Controls.ContentControl).FontWeight
                formatArgs.FontStyle = DirectCast(SelectedItem, System.Windows.Controls.ContentControl).FontStyle
                formatArgs.TextOnlyElements = True


            ElseIf TypeOf SelectedItem Is MapLabel Then
                formatArgs.Color1 = DirectCast(DirectCast(SelectedItem, MapLabel).Foreground, Media.SolidColorBrush)
                formatArgs.Color2 = DirectCast(DirectCast(SelectedItem, MapLabel).Background, Media.SolidColorBrush)
                formatArgs.FontSize = DirectCast(SelectedItem, MapLabel).FontSize
                formatArgs.FontFamily = DirectCast(SelectedItem, MapLabel).FontFamily
                formatArgs.FontWeight = DirectCast(SelectedItem, MapLabel).FontWeight
                formatArgs.FontStyle = DirectCast(SelectedItem, MapLabel).FontStyle
                formatArgs.TextOnlyElements = True

            End If
            ' Fields the matching branch did not set keep their defaults. A stroke, for example,
            ' sends FontSize 0 and no FontFamily.
            RaiseEvent FormatCopied(Me, formatArgs)

        End If

    End Sub
End Class

''' <summary>
''' Object to temporarily hold copied format attributes to place onto other objects.
''' </summary>
''' <remarks></remarks>

Public Class TextFormatEventArgs : Inherits EventArgs
    Public Property FontFamily As Media.FontFamily
    Public Property FontSize As Double
    Public Property Color1 As Media.SolidColorBrush
    Public Property Color2 As Media.SolidColorBrush
    Public Property FontWeight As FontWeight
    Public Property FontStyle As FontStyle
    Public Property LineThickness As Double
    Public Property TextOnlyElements As Boolean
    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' LineThickness stays 0 and TextOnlyElements stays False with this constructor.
    ''' </summary>
    Public Sub New(ByVal font As Media.FontFamily, ByVal size As Double, ByVal colour1 As Media.SolidColorBrush, ByVal colour2 As Media.SolidColorBrush, ByVal fweight As FontWeight, ByVal fstyle As FontStyle)
        Me.FontFamily = font
        Me.FontSize = size
        Me.Color1 = colour1
        Me.Color2 = colour2
        Me.FontWeight = fweight
        Me.FontStyle = fstyle
    End Sub

End Class
