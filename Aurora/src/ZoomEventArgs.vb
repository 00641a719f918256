''' <summary>
''' Event argument that records whether a zoom went in or out.
''' </summary>
Public Class ZoomEventArgs
  Inherits EventArgs

  Public Property ZoomedIn As Boolean

  Public Sub New(inDirection As Boolean)
    Me.ZoomedIn = inDirection
  End Sub
End Class
