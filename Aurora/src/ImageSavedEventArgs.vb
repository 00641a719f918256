' Carries an exported image's bytes and its file extension from SaveImageOverrideCommand to
' ImageSaved handlers; disposing drops the byte array reference.
Imports Valvivio.Enums

Friend Class ImageSavedEventArgs
Inherits EventArgs
Implements IDisposable

    Public Sub New(newImg As Byte(), extension As ImageExtension)
        _newImage = newImg
        SaveImageExtension = extension
    End Sub

    Private _newImage As Byte()
    Public Property NewImage() As Byte()
        Get
            Return _newImage
        End Get
        Set(ByVal Value As Byte())
            _newImage = Value
        End Set
    End Property

    Private disposedValue As Boolean ' To detect redundant calls

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' Only this object's reference is cleared, so a handler that kept the array from
                ' NewImage still holds it.
                _newImage = Nothing
            End If
        End If
        ' Set even when already disposed, so repeat Dispose calls do nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
        GC.Collect()
    End Sub

    Public Property SaveImageExtension As ImageExtension

End Class
