Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Automation.Peers
Imports System.Windows.Automation.Provider

''' <summary>
''' Mechanism to execute operations on multiple thumbs simultaneously.
''' </summary>
Public NotInheritable Class ThumbGroup

    ''' <summary>
    ''' Re-broadcast when one thumb is moved (using physical arrow key). 
    ''' Enables the selected Thumbs to move together as a group, instead of individually.
    ''' </summary>
    Public Shared Event Move As MoveHandler

    ''' <summary>
    ''' Re-broadcast when one thumb is resized (using physical arrow key). 
    ''' Enables the selected Thumbs to resize together as a group, instead of individually.
    ''' </summary>
    Public Shared Event Resize As ResizeHandler

    ''' <summary>
    ''' Begin rotating all selected items based on the amount that an individual thumb to which all other thumbs are connected is rotated.
    ''' </summary>
    Public Shared Event BeginRotate As BeginRotateEventHandler

    ''' <summary>
    ''' Start rotating all selected items based on the amount that an individual thumb to which all other thumbs are connected is rotated.
    ''' </summary>
    Public Shared Event EndRotate As EndRotateEventHandler

    ''' <summary>
    ''' Finished rotating all selected items based on the amount that an individual thumb to which all other thumbs are connected is rotated.
    ''' </summary>
    Public Shared Event RotateCompleted As RotateCompletedEventHandler

    ''' <summary>
    ''' Detach all grouped thumbs. Occurs when new thumbs are selected or selection is removed.
    ''' </summary>
    Public Shared Event DetachGroupedThumbs As DetachGroupedThumbsEventHandler

    ''' <summary>
    ''' Detach all grouped thumbs.
    ''' </summary>
    Public Shared Sub DetachAllGroupedThumbs()
        ' Handlers run synchronously on the calling thread, one after another. With no
        ' subscribers, RaiseEvent does nothing.
        RaiseEvent DetachGroupedThumbs()
    End Sub

    ''' <summary>
    ''' These events are Shared, so every subscribed thumb receives every broadcast, including the
    ''' thumb that raised it. The class holds each subscriber until it removes its handler.
    ''' </summary>
    Public Shared Sub RaiseBeginRotate()
        RaiseEvent BeginRotate()
    End Sub

    Public Shared Sub RaiseEndRotate()
        RaiseEvent EndRotate()
    End Sub

    Public Shared Sub RaiseRotateCompleted()
        RaiseEvent RotateCompleted()
    End Sub

    ''' <summary>
    ''' originalItemMoved is passed on so handlers can tell which item started the move. It may be
    ''' Nothing; it is passed through unchecked.
    ''' </summary>
    Public Shared Sub RaiseMove(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal originalItemMoved As FrameworkElement)
        ' One MoveEventArgs instance goes to every handler. A handler that changes its properties
        ' changes what later handlers see.
        RaiseEvent Move(New MoveEventArgs(horizontalChange, verticalChange, originalItemMoved))
    End Sub

    ''' <summary>
    ''' The alignment values are passed through as given; nothing here checks them against the
    ''' change values.
    ''' </summary>
    Public Shared Sub RaiseResize(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal horizontalAlign As HorizontalAlignment, ByVal verticalAlign As VerticalAlignment)
        ' One ResizeEventArgs instance is shared by all handlers, so changes made by one handler
        ' are seen by the next.
        RaiseEvent Resize(New ResizeEventArgs(horizontalChange, verticalChange, horizontalAlign, verticalAlign))
    End Sub

    ''' <summary>
    ''' These delegates are nested, so outside code refers to them as ThumbGroup.MoveHandler and so
    ''' on.
    ''' </summary>
    Public Delegate Sub MoveHandler(ByVal e As MoveEventArgs)
    Public Delegate Sub ResizeHandler(ByVal e As ResizeEventArgs)
    Public Delegate Sub BeginRotateEventHandler()
    Public Delegate Sub EndRotateEventHandler()
    Public Delegate Sub RotateCompletedEventHandler()
    Public Delegate Sub DetachGroupedThumbsEventHandler()

End Class

''' <summary>
''' Represents a move event.
''' </summary>
Public Class MoveEventArgs
    Inherits EventArgs

    Private _horizontalChange As Double
    Public Property HorizontalChange As Double
        Get
            Return _horizontalChange
        End Get
        Set(ByVal value As Double)
            _horizontalChange = value
        End Set
    End Property

    Private _verticalChange As Double
    Public Property VerticalChange As Double
        Get
            Return _verticalChange
        End Get
        Set(ByVal value As Double)
            _verticalChange = value
        End Set
    End Property
    Private _originalItemMoved As FrameworkElement
    Public Property OriginalItemMoved As FrameworkElement
        Get
            Return _originalItemMoved
        End Get
        Set(ByVal value As FrameworkElement)
            _originalItemMoved = value
        End Set
    End Property

    ''' <summary>
    ''' Values are stored exactly as given. Zero changes still produce an event.
    ''' </summary>
    Public Sub New(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal originalItemMoved As FrameworkElement)
        _horizontalChange = horizontalChange
        _verticalChange = verticalChange
        _originalItemMoved = originalItemMoved
    End Sub
End Class

''' <summary>
''' Represent a resize event.
''' </summary>
Public Class ResizeEventArgs
    Inherits EventArgs

    Private _horizontalChange As Double
    Public Property HorizontalChange As Double
        Get
            Return _horizontalChange
        End Get
        Set(ByVal value As Double)
            _horizontalChange = value
        End Set
    End Property

    Private _verticalChange As Double
    Public Property VerticalChange As Double
        Get
            Return _verticalChange
        End Get
        Set(ByVal value As Double)
            _verticalChange = value
        End Set
    End Property

    Private _horizontalAlignment As HorizontalAlignment
    Public Property HorizontalAlignment As HorizontalAlignment
        Get
            Return _horizontalAlignment
        End Get
        Set(ByVal value As HorizontalAlignment)
            _horizontalAlignment = value
        End Set
    End Property

    Private _verticalAlignment As VerticalAlignment
    Public Property VerticalAlignment As VerticalAlignment
        Get
            Return _verticalAlignment
        End Get
        Set(ByVal value As VerticalAlignment)
            _verticalAlignment = value
        End Set
    End Property

    ''' <summary>
    ''' No check is made that the changes are non-zero or that the alignments are set.
    ''' </summary>
    Public Sub New(ByVal horizontalChange As Double, ByVal verticalChange As Double, ByVal horizontalAlign As HorizontalAlignment, ByVal verticalAlign As VerticalAlignment)
        _horizontalChange = horizontalChange
        _verticalChange = verticalChange
        _horizontalAlignment = horizontalAlign
        _verticalAlignment = verticalAlign
    End Sub
End Class
