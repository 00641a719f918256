' A description attribute whose text starts as a resource key and is resolved on first read. The
' constructor keeps the key as the base description, along with a resources type. The first read
' of Description fetches that type's static ResourceManager and Culture properties by reflection
' and replaces the key with the looked-up string. Every later read returns that cached text.
#Region " Imports "

Imports System.ComponentModel
Imports System.Globalization
Imports System.Resources
Imports System.Reflection

#End Region

<AttributeUsage(AttributeTargets.All, Inherited:=False, allowMultiple:=True)> _
Public NotInheritable Class LocalizedDescriptionAttribute
    Inherits DescriptionAttribute

#Region "Instance Fields"

    Private ReadOnly _resourcesType As Type
    ''' <summary>
    ''' Once True, later culture changes are no longer picked up.
    ''' </summary>
    Private _isLocalized As Boolean

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Creates localized description attribute for type from resource
    ''' </summary>
    ''' <param name="description">Resource key</param>
    ''' <param name="resourcesType">Resource type</param>
    Public Sub New(ByVal description As String, ByVal resourcesType As Type)
        MyBase.New(description)
        Me._resourcesType = resourcesType
    End Sub

#End Region

    ''' <summary>
    ''' Gets localized or non-localized description
    ''' </summary>
    Public Overrides ReadOnly Property Description() As String
        Get
            If (Not Me._isLocalized) Then
                Dim resMan As ResourceManager = TryCast(Me._resourcesType.InvokeMember("ResourceManager", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty, Nothing, Nothing, New Object() {}), ResourceManager)
                Dim resCulture As CultureInfo = TryCast(Me._resourcesType.InvokeMember("Culture", BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.GetProperty, Nothing, Nothing, New Object() {}), CultureInfo)

                Me._isLocalized = True
                If (resMan IsNot Nothing) Then
                    ' GetString gives Nothing for an unknown key; a ResourceManager that comes
                    ' back Nothing leaves the key itself as the text.
                    Me.DescriptionValue = resMan.GetString(Me.DescriptionValue, resCulture)
                End If
            End If

            Return Me.DescriptionValue
        End Get
    End Property

End Class
