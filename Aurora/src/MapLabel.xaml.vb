' Provides an editable map label as a ContentControl that switches its ContentTemplate between the
' "EditModeTemplate" and "DisplayModeTemplate" resources. A click on the text block enters edit
' mode, and losing keyboard focus in the text box returns to display mode. EnterSelectMode and
' LeaveSelectMode do the same switch from code. Color dependency properties are turned into
' Foreground and Background brushes. FindResource needs both template keys to be reachable from
' this element.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports Valvivio.ResourceTools.LocalizationExtension

''' <summary>
''' Interaction logic for MapLabel.xaml
''' </summary>
Partial Public Class MapLabel
    Inherits ContentControl

#Region " Constructors and Properties "

    ''' <summary>
    ''' The ReadOnly and InEditMode change callbacks are empty, so these values act only through
    ''' bindings or code that reads them, and neither one switches the template.
    ''' </summary>
    Public Shared ReadOnly ReadOnlyProperty As DependencyProperty = DependencyProperty.Register("ReadOnly", GetType(Boolean), GetType(MapLabel), New UIPropertyMetadata(False, AddressOf ReadOnlyPropertyChanged))
    Public Shared ReadOnly InEditModeProperty As DependencyProperty = DependencyProperty.Register("InEditMode", GetType(Boolean), GetType(MapLabel), New UIPropertyMetadata(True, AddressOf IsInEditModePropertyChanged))
    ''' <summary>
    ''' Both colors default to White, but callbacks run only on change, so Foreground and Background
    ''' stay as the style gives them until a color is set.
    ''' </summary>
    Public Shared ReadOnly ForegroundColorProperty As DependencyProperty = DependencyProperty.Register("ForegroundColor", GetType(Color), GetType(MapLabel), New UIPropertyMetadata(Colors.White, AddressOf ForegroundColorPropertyChanged))
    Public Shared ReadOnly BackgroundColorProperty As DependencyProperty = DependencyProperty.Register("BackgroundColor", GetType(Color), GetType(MapLabel), New UIPropertyMetadata(Colors.White, AddressOf BackgroundColorPropertyChanged))

    ''' <summary>
    ''' Gets or sets whether the label is to be displayer in read-only mode.
    ''' If True, the label will be displayed in read-only mode, no editing will be possible.
    ''' </summary>
    Public Property [ReadOnly]() As Boolean
        Get
            Return CBool(GetValue(ReadOnlyProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(ReadOnlyProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets whether the label is in Edit Mode or not.
    ''' When in Edit Mode, the label displays its content in the label edition zone.
    ''' </summary>
    Public Property InEditMode() As Boolean
        Get
            Return CBool(GetValue(InEditModeProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(InEditModeProperty, value)
        End Set
    End Property

    Public Property ForegroundColor() As Color
        Get
            Return CType(GetValue(ForegroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(ForegroundColorProperty, value)
        End Set
    End Property

    Public Property BackgroundColor() As Color
        Get
            Return CType(GetValue(BackgroundColorProperty), Color)
        End Get
        Set(ByVal value As Color)
            SetValue(BackgroundColorProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' These are plain CLR properties, not dependency properties, so they cannot be binding targets
    ''' and raise no change notification.
    ''' </summary>
    Public Property TargetTemplateType As Valvivio.Enums.CardTemplateType

    Public Property UsedToLabelCredentialInfo As Boolean

    Private Shared Sub ReadOnlyPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub IsInEditModePropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

    End Sub

    Private Shared Sub ForegroundColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        ' A new SolidColorBrush is created on each change; the existing brush is not modified.
        CType(sender, MapLabel).Foreground = New SolidColorBrush(CType(e.NewValue, Color))
    End Sub

    Private Shared Sub BackgroundColorPropertyChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        CType(sender, MapLabel).Background = New SolidColorBrush(CType(e.NewValue, Color))
    End Sub

#End Region

#Region " Constructors and End "

    ''' <summary>
    ''' Initializes a new instance of the MapLabel class.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        ' The initial content is the localized text for the "Label" resource key.
        Me.Content = GetResource("Label")
    End Sub

#End Region

#Region " Methods "

    Private Sub OnTextBlockMouseLeftButtonDown(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
        ' Marking the event handled stops the click from bubbling to ancestors after the switch to
        ' edit mode.
        Me.ContentTemplate = CType(Me.FindResource("EditModeTemplate"), DataTemplate)
        e.Handled = True

    End Sub

    Private Sub OnTextBoxLostKeyboardFocus(ByVal sender As Object, ByVal e As KeyboardFocusChangedEventArgs)
        ' Losing focus commits nothing by itself; it only swaps back to the display template.
        Me.ContentTemplate = CType(Me.FindResource("DisplayModeTemplate"), DataTemplate)
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Lets callers outside the control switch to the edit template without a mouse click.
    ''' </summary>
    Public Sub EnterSelectMode()
        Me.ContentTemplate = CType(Me.FindResource("EditModeTemplate"), DataTemplate)

    End Sub

    Public Sub LeaveSelectMode()
        Me.ContentTemplate = CType(Me.FindResource("DisplayModeTemplate"), DataTemplate)

    End Sub

    Private Sub TextBox_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs)
        ' Marks every key release as handled, so key-up events from the text box do not bubble to
        ' ancestors.
        e.Handled = True
    End Sub

#End Region

End Class
