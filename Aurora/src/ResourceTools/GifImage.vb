Imports System.Windows.Threading

Namespace ResourceTools

    ''' <summary>
    ''' An image that plays an animated GIF: Source names the file; with AutoStart it runs through
    ''' the GIF's frames once loaded, and stops when unloaded.
    ''' </summary>
    Public Class GifImage
        Inherits System.Windows.Controls.Image

        Private _frames As IList(Of BitmapFrame)
        Private _frameIndex As Integer
        Private ReadOnly _timer As New DispatcherTimer With {.Interval = TimeSpan.FromMilliseconds(100)}

        Public Property AutoStart As Boolean

        Public Sub New()
            AddHandler _timer.Tick, Sub() ShowNextFrame()
            AddHandler Loaded, Sub() If AutoStart Then StartAnimation()
            AddHandler Unloaded, Sub() _timer.Stop()
        End Sub

        Public Sub StartAnimation()
            If _frames Is Nothing Then
                Dim frame As BitmapFrame = TryCast(Source, BitmapFrame)
                If frame Is Nothing OrElse frame.Decoder Is Nothing OrElse frame.Decoder.Frames.Count < 2 Then Return
                _frames = frame.Decoder.Frames
            End If
            _timer.Start()
        End Sub

        Private Sub ShowNextFrame()
            _frameIndex = (_frameIndex + 1) Mod _frames.Count
            Source = _frames(_frameIndex)
        End Sub

    End Class

End Namespace
