' Provides a clickable control that stands for a link to another map and forwards mouse releases
' as a MapLinkClicked event. Most appearance settings are dependency properties whose change
' callbacks copy the new value onto the control. ForegroundColor becomes the Foreground brush.
' Fill, outline and thickness are applied to the Shape that the control's Content must be.
' LinkedMap is an ordinary field-backed property whose setter also copies the map's name into the
' tooltip.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes

Public Class MapLink : Inherits UserControl

#Region "Dependency Properties"
    ''' <summary>
    ''' This property is registered without metadata, so it has no change callback and nothing in
    ''' this class reacts when it is set.
    ''' </summary>
    Public Shared ReadOnly LinkedMapPlacementProperty As DependencyProperty = DependencyProperty.Register("LinkedMapPlacement", GetType(LinkedMapPlacement), GetType(MapLink))
    ''' <summary>
    ''' Change callbacks run only when a value actually changes. The default colours declared here
    ''' are therefore not pushed onto Foreground or the shape by this class.
    ''' </summary>
    Public Shared ReadOnly ForegroundColorProperty As DependencyProperty = DependencyProperty.Register("ForegroundColor", GetType(Color), GetType(MapLink), New UIPropertyMetadata(Color.FromArgb(255, 40, 130, 190), AddressOf ForegroundColorPropertyChanged))
    Public Shared ReadOnly OutlineColorProperty As DependencyProperty = DependencyProperty.Register("OutlineColor", GetType(Color), GetType(MapLink), New UIPropertyMetadata(Color.FromArgb(255, 40, 130, 190), AddressOf OutlineColorPropertyChanged))
    Public Shared ReadOnly FillColorProperty As DependencyProperty = DependencyProperty.Register("FillColor", GetType(Color), GetType(MapLink), New UIPropertyMetadata(Colors.Transparent, AddressOf FillColorPropertyChanged))
    ''' <summary>
    ''' The default is written as 3.0 because the registered type is Double, and WPF rejects a
    ''' default value whose type does not match the property type.
    ''' </summary>
    Public Shared ReadOnly LineThicknessProperty As DependencyProperty = DependencyProperty.Register("LineThickness", GetType(Double), GetType(MapLink), New UIPropertyMetadata(3.0, AddressOf LineThicknessPropertyChanged))
#End Region

    Public Sub New()

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The event is raised with empty EventArgs, so handlers tell links apart through the sender.
    ''' </summary>
    Public Event MapLinkClicked As EventHandler

#Region "Getter Setters"
    ''' <summary>
    ''' This property is not a dependency property, so it cannot be bound or styled. Setting it to
    ''' Nothing leaves the previous tooltip in place.
    ''' </summary>
    Friend Property LinkedMap As Map
        Get
            Return _linkedMap
        End Get
        Set(ByVal value As Map)
            _linkedMap = value
            If _linkedMap IsNot Nothing Then
                ToolTip = _linkedMap.Name
            End If
        End Set
    End Property
    Private _linkedMap As Map

    Public Property LinkedMapPlacement As LinkedMapPlacement
        Get
            Return DirectCast(GetValue(LinkedMapPlacementProperty), LinkedMapPlacement)
        End Get
        Set(ByVal value As LinkedMapPlacement)
            SetValue(LinkedMapPlacementProperty, value)
        End Set
    End Property

    Public Property ForegroundColor As Color
        Get
            Return DirectCast(GetValue(ForegroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ForegroundColorProperty, value)
        End Set
    End Property

    Public Property FillColor As Color
        Get
            Return DirectCast(GetValue(FillColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(FillColorProperty, value)
        End Set
    End Property

    Public Property OutlineColor As Color
        Get
            Return DirectCast(GetValue(OutlineColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(OutlineColorProperty, value)
        End Set
    End Property

    Public Property LineThickness As Double
        Get
            Return DirectCast(GetValue(LineThicknessProperty), Double)
        End Get
        Set(ByVal value As Double)
            SetValue(LineThicknessProperty, value)
        End Set
    End Property
#End Region

    'Events
    Private Sub MapLink_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles Me.MouseUp
        ' The event fires on the release of any mouse button over the control, not only the left
        ' button.
        RaiseEvent MapLinkClicked(Me, New EventArgs())
    End Sub

    'Dependency Property Change Events
    Private Shared Sub ForegroundColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' This narrowing assignment compiles only with Option Strict Off. It succeeds because
        ' these callbacks are registered only on MapLink.
        Dim maplink As MapLink = sender
        ' A new brush is created on every change rather than mutating an existing one.
        maplink.Foreground = New SolidColorBrush(DirectCast(e.NewValue, Color))
    End Sub
    Private Shared Sub FillColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' Content must be a Shape, or CType throws InvalidCastException. If Content is Nothing,
        ' the cast yields Nothing and the next line throws NullReferenceException.
        Dim linkedMapIcon As Shape = CType(CType(sender, MapLink).Content, Shape)
        ' e.NewValue is an Object, and it is converted implicitly to the Color the brush
        ' constructor expects.
        linkedMapIcon.Fill = New SolidColorBrush(e.NewValue)
    End Sub
    Private Shared Sub OutlineColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim linkedMapIcon As Shape = CType(CType(sender, MapLink).Content, Shape)
        linkedMapIcon.Stroke = New SolidColorBrush(e.NewValue)
    End Sub
    Private Shared Sub LineThicknessPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim linkedMapIcon As Shape = CType(CType(sender, MapLink).Content, Shape)
        ' The boxed Double is assigned implicitly, and this relies on the property being
        ' registered as Double.
        linkedMapIcon.StrokeThickness = e.NewValue
    End Sub
End Class
