''' <summary>
''' Plain property holder for one magnetic stripe track element, plus an observable list of elements
''' tied to a parent track.
''' </summary>
Public Class MagneticStripTrackElement
    Public Property Length
    Public Property PaddingCharacter
    Public Property PaddingLocation
    Public Property Item
    Public Property Position
End Class

Public Class MagneticStripTrackElementsList : Inherits HelperClasses.MTObservableCollection(Of MagneticStripTrackElement)
    Public Property Parent As MagneticStripeTrack

End Class
