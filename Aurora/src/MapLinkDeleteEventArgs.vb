''' <summary>
''' Carries the MapLink being deleted, held in a settable property, as the argument of a delete
''' event.
''' </summary>
Public Class MapLinkDeleteEventArgs
  Inherits EventArgs

  Private _mapLink As MapLink

  Public Property MapLink() As MapLink
    Get
      Return Me._mapLink
    End Get
    Set(ByVal value As MapLink)
      Me._mapLink = value
    End Set
  End Property

  Public Sub New(ByVal mlink As MapLink)
    Me.MapLink = mlink
  End Sub
End Class
