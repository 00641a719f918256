Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Math

Public MustInherit Class ValvivioMapThumb

    Inherits Thumb

#Region "Dependency Properties"

    ''' <summary>
    ''' Defaults to False.
    ''' </summary>
    Public Shared ReadOnly SnapToGridProperty As DependencyProperty = DependencyProperty.Register("SnapToGrid", GetType(Boolean), GetType(ValvivioMapThumb), New UIPropertyMetadata(False))

#End Region 'Dependency Properties

#Region "Class Member Declarations"

    ''' <summary>
    ''' Shared fields keep one copy for all thumbs. Only one rotation's centre, start vector and
    ''' angle can be held at a time.
    ''' </summary>
    Protected Shared CenterPoint As Point
    Protected Shared Start As Vector
    Protected Shared DeltaAngle As Double

#End Region 'Class Member Declarations

#Region "Implementations"

    ''' <summary>
    ''' Event raised when the Item represented by this Thumb should be removed.
    ''' </summary>
    Public Event Delete As EventHandler

    ''' <summary>
    ''' Gets or sets whether the thumb should move in relation to dragging.
    ''' </summary>
    Public Property SnapToGrid() As Boolean
        Get
            Return CType(Me.GetValue(SnapToGridProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me.SetValue(SnapToGridProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Given a frameworkelement, returns point p rotated according to the framework's render transform.
    ''' </summary>
    Public Shared Overloads Function CorrectXYRotation(ByVal item As FrameworkElement, ByVal p As Point) As Point
        ' Only a RotateTransform set directly as RenderTransform is recognised. A TransformGroup
        ' or any other transform leaves p unchanged.
        Dim rotation As RotateTransform = TryCast(item.RenderTransform, RotateTransform)

        If rotation IsNot Nothing Then
            ' Rotates about the transform's own CenterX/CenterY.
            p = rotation.Transform(p)
        End If

        Return p
    End Function

    ''' <summary>
    ''' Given a frameworkelement, returns the angle by which the framework's render transform is rotated.
    ''' </summary>
    Public Shared Overloads Function RetrieveRotationAngle(ByVal item As FrameworkElement) As Double
        Dim angle As Double
        Dim rotation As RotateTransform = TryCast(item.RenderTransform, RotateTransform)

        If rotation IsNot Nothing Then
            ' Converts degrees to radians, e.g. 90 * PI / 180 ≈ 1.5708.
            angle = rotation.Angle * PI / 180 'to convert to radians
        Else
            ' Items without a direct RotateTransform report 0 radians.
            angle = 0
        End If

        Return angle
    End Function

    Public Overloads Function GetValvivioMapResizeThumbs(ByVal item As ValvivioMapThumb) As UIElementCollection
        ' Uses item's DataContext, not Me. That DataContext must be a DependencyObject whose first
        ' visual child is a Grid holding a control named "resizer", with its template applied.
        ' Otherwise the cast or FindName fails and this throws.
        Dim frameworkGrid As Grid = CType(VisualTreeHelper.GetChild(CType(item.DataContext, DependencyObject), 0), Grid)
        Dim resizer As Control = CType(frameworkGrid.FindName("resizer"), Control)
        Dim resizeTemplateRoot As Grid = CType(resizer.Template.FindName("resizeTemplateRoot", resizer), Grid)
        Return resizeTemplateRoot.Children
    End Function


#End Region 'Implementations

End Class
