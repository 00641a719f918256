' Describes one kind of widget that can be added, and builds it on request. Only Visibility raises
' PropertyChanged.
Imports System.ComponentModel
Imports System.Windows

Public Class WidgetDescriptor
    Implements INotifyPropertyChanged

    Public Property Description As String = "Status Widget"
    Public Property IconPath As String
    Public Property WidgetType As Type = GetType(Widget)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Function GetWidget() As Widget
        ' Calls WidgetType's one-argument constructor, passing Description as the title. The type
        ' therefore needs a New(title As Object) constructor, as Widget has, or creation fails.
        Return Activator.CreateInstance(_WidgetType, _Description)
    End Function

    Private _visibility As Visibility = Visibility.Visible
    Public Property Visibility As Visibility
        Get
            ' VB names are case-insensitive, so _Visibility here is the _visibility field declared
            ' above.
            Return _Visibility
        End Get
        Set(value As Visibility)
            _Visibility = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Visibility)))
        End Set
    End Property

End Class
