' Wraps a Group for binding, with equality decided by ID rather than by the wrapped object.
Imports System.ComponentModel

Partial Friend Class GroupViewModel
    Inherits ViewModelBase
    Implements IEquatable(Of GroupViewModel)

    Public Sub New(group As Group)
        Me.New()
        Me.Group = group
    End Sub
    Public Sub New()
    End Sub


    Private _group As Group

    Public Property Group As Group
        Get
            Return _group
        End Get
        Set(value As Group)
            _group = value
        End Set
    End Property

    ''' <summary>
    ''' Object.Equals spares a Nothing check on this side's ID; two wrappers with the same ID are
    ''' equal even when they hold different Group instances.
    ''' </summary>
    Public Overloads Function Equals(other As GroupViewModel) As Boolean Implements IEquatable(Of GroupViewModel).Equals
        Return Object.Equals(ID, other.ID)
    End Function


    ''' <summary>
    ''' Shared, so every instance raises these notifications with the same argument objects.
    ''' </summary>
    Protected Shared ActivePropertyChangedEventArgs As New PropertyChangedEventArgs("Active")
    Protected Shared IntrusionUserPropertyChangedEventArgs As New PropertyChangedEventArgs("IntrusionUser")


    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
