' Pairs a CultureInfo with a display name for a language picker. A bare culture converts
' implicitly into an item named by its DisplayName, and an item converts explicitly back to its
' culture. An item can be compared either with a bare culture or with another item.
Imports System.ComponentModel
Imports System.Globalization

Public Class CultureListItem
    Implements IEquatable(Of CultureInfo)
    Implements IEquatable(Of CultureListItem)

    Private _culture As CultureInfo
    Public Property Culture As CultureInfo
        Get
            Return _culture
        End Get
        Set(value As CultureInfo)
            _culture = value
        End Set
    End Property

    Public Property Name As String

    Public Sub New(culture As CultureInfo, name As String)
        Me.Culture = culture
        Me.Name = name
    End Sub

    Public Overloads Function Equals(other As CultureInfo) As Boolean Implements IEquatable(Of CultureInfo).Equals
        Return Culture.Equals(other)
    End Function
    Public Overloads Shared Widening Operator CType(initialData As CultureInfo) As CultureListItem
        Return New CultureListItem(initialData, initialData.DisplayName)
    End Operator
    Public Overloads Shared Narrowing Operator CType(initialData As CultureListItem) As CultureInfo
        Return initialData.Culture
    End Operator

    ''' <summary>
    ''' Equal only when the cultures match and the names match ignoring case, so an item named
    ''' English equals one named english for the same culture.
    ''' </summary>
    Public Overloads Function Equals(other As CultureListItem) As Boolean Implements IEquatable(Of CultureListItem).Equals
        If other.Culture.Equals(Me.Culture) And String.Compare(other.Name, Me.Name, ignoreCase:=True) = 0 Then
            Return True
        Else
            Return False
        End If
    End Function
End Class
