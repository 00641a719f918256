' Holds the size of a new card in inches, starting at 3.313 by 2.063, and derives the orientation
' from that size. Setting Orientation swaps height and width when the current shape does not
' match. Because each size setter also raises an Orientation change, bound views stay in step
' whichever property is edited.
Imports System.ComponentModel

Class CreateCardViewModel
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    Private _cardWidth As Double = 3.313 ' This is in inches 
    Public Property CardWidth As Double
        Get
            Return _cardWidth
        End Get
        Set(value As Double)
            _cardWidth = value
            RaiseEvent PropertyChanged(Me, CardWidthPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, OrientationPropertyChangedEventArgs)
        End Set
    End Property

    Private _cardHeight As Double = 2.063 ' This is in inches
    Public Property CardHeight As Double
        Get
            Return _cardHeight
        End Get
        Set(value As Double)
            _cardHeight = value
            RaiseEvent PropertyChanged(Me, CardHeightPropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, OrientationPropertyChangedEventArgs)
        End Set
    End Property

    Public Property Orientation As TemplateOrientation
        Get
            Dim retVal = TemplateOrientation.Landscape
            ' Equal sides count as Landscape; only a strictly taller card is portrait.
            If CardHeight > CardWidth Then retVal = TemplateOrientation.Portriat
            Return retVal
        End Get
        Set(value As TemplateOrientation)
            ' The sides are swapped only when the current shape disagrees with the requested
            ' orientation; otherwise the size stays as it is.
            If value = TemplateOrientation.Landscape Then
                If CardHeight > CardWidth Then
                    Dim switch As Double
                    switch = CardHeight
                    ' The swap goes through the properties, so each side raises its own change
                    ' event and an Orientation event.
                    CardHeight = CardWidth
                    CardWidth = switch
                End If
            Else
                If CardHeight < CardWidth Then
                    Dim switch As Double
                    switch = CardHeight
                    CardHeight = CardWidth
                    CardWidth = switch
                End If
            End If
            ' Raised even when no swap happened, so the view reads the orientation again after
            ' every set.
            RaiseEvent PropertyChanged(Me, OrientationPropertyChangedEventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The event argument objects are made once per instance and reused on every raise.
    ''' </summary>
    Private CardHeightPropertyChangedEventArgs As New PropertyChangedEventArgs("CardHeight")
    Private CardWidthPropertyChangedEventArgs As New PropertyChangedEventArgs("CardWidth")
    Private OrientationPropertyChangedEventArgs As New PropertyChangedEventArgs("Orientation")
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
