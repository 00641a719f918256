' A TextBox that, when constructed, applies the MapItemEditableTextBox style from the
' application's StylesDictionary.xaml.
Imports System.Windows

Public Class MapLabelTextBox
    Inherits System.Windows.Controls.TextBox

    Private _stylesDictionary As System.Windows.ResourceDictionary

    Public Sub New()
        MyBase.New()
        Me._stylesDictionary = New System.Windows.ResourceDictionary
        Me._stylesDictionary.Source = New Uri("pack://application:,,,/Resources/StylesDictionary.xaml")
        Me.Style = CType(Me._stylesDictionary("MapItemEditableTextBox"), System.Windows.Style)
        ' This is set after the style, so the local zero padding overrides any padding the style
        ' sets.
        Me.Padding = New Thickness(0)
    End Sub

End Class
