' Holds the data for a message dialog: the text, whether a cancel button is shown (off by default)
' and an optional width. Each setter stores the value and raises PropertyChanged with an argument
' object kept per instance, so bound controls update when any of them changes.
Imports System.ComponentModel

Class ErrorMessage
    Inherits DialogViewModel
    Implements INotifyPropertyChanged

    Public Sub New(message As String)
        ' Goes through the property so the message is set along the same notifying path as later
        ' changes.
        Me.Message = message
    End Sub

    Private DisplayCancelButtonPropertyChanged As New PropertyChangedEventArgs("DisplayCancelButton")
    Private MessagePropertyChanged As New PropertyChangedEventArgs("Message")
    Private WidthPropertyChanged As New PropertyChangedEventArgs("Width")
    Private _displayCancelButton As Boolean = False
    Private _message As String
    ''' <summary>
    ''' Nullable, so a dialog can leave the width unset when no value is given.
    ''' </summary>
    Private _width As Double?
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(value As String)
            _message = value
            RaiseEvent PropertyChanged(Me, MessagePropertyChanged)
        End Set
    End Property
    Public Property DisplayCancelButton As Boolean
        Get
            Return _displayCancelButton
        End Get
        Set(value As Boolean)
            _displayCancelButton = value
            RaiseEvent PropertyChanged(Me, DisplayCancelButtonPropertyChanged)
        End Set
    End Property
    Public Property Width As Double?
        Get
            Return _width
        End Get
        Set(value As Double?)
            _width = value
            RaiseEvent PropertyChanged(Me, WidthPropertyChanged)
        End Set
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
