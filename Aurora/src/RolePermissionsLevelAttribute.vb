Imports System.Reflection

<ObfuscationAttribute(Exclude:=True)>
Public Class RolePermissionsLevelAttribute
    Inherits Attribute

    ''' <summary>
    ''' Set only by the constructor; there is no parameterless constructor, so every use must name a
    ''' level.
    ''' </summary>
    Public Property PermissionsLevel As PermissionsLevel

#Region "Constructors"

    ''' <summary>
    ''' Custom attribute to set the Permission Level on a SQL table column
    ''' </summary>
    ''' <param name="level">The <see cref="PermissionsLevel"/></param>
    Public Sub New(ByVal level As PermissionsLevel)
        PermissionsLevel = level
    End Sub

#End Region ' Constructors 

End Class
