''' <summary>
''' Offers the door groups of the door's grandparent as the places the door can be moved to, leaving
''' out the group that currently holds the door, and keeps the pick in DoorGroupChoice for the
''' caller to read. The options are Nothing when no door was given.
''' </summary>
Friend Class ChangeDoorGroupSelectionViewModel
    Inherits DialogViewModel

#Region "Fields"
Private _doorBeingSwitched As EPlexDoor
Private _doorGroup As DoorGroup
#End Region
#Region "Bindable Properties"
Public ReadOnly Property DoorBeingSwitched As EPlexDoor
    Get
        Return _doorBeingSwitched
    End Get
End Property

Public ReadOnly Property DoorGroupOptions As IEnumerable(Of DoorGroup)
    Get
        If _doorBeingSwitched Is Nothing Then
            Return Nothing
        Else
            Return _doorBeingSwitched.Parent.Parent.DoorGroups.Where(Function(dg) Not Equals(dg.ID, DoorBeingSwitched.Parent.ID))
        End If
    End Get
End Property

Public Property DoorGroupChoice As DoorGroup
    Get
        Return _doorGroup
    End Get
    Set(value As DoorGroup)
        _doorGroup = value
    End Set
End Property
#End Region
#Region "Constructor/Initialization"
Public Sub New(doorBeingSwitched As EPlexDoor)
    _doorBeingSwitched = doorBeingSwitched
End Sub
#End Region
End Class
