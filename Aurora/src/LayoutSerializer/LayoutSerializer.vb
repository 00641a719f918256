' Defines Telerik docking pane subclasses whose added properties are marked to serialize as XML
' attributes, so a pane's selected site, door group, gateway, door or text mode is stored with its
' layout.
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Docking

Namespace LayoutSerializer

Public Class EPlexDoorStatusPane
    Inherits Pane

    <Xml.Serialization.XmlAttribute()>
    Public Property SelectedSite As String
    <Xml.Serialization.XmlAttribute()>
    Public Property SelectedDoorGroup As String
    <Xml.Serialization.XmlAttribute()>
    Public Property TextMode As Boolean

End Class

''' <summary>
''' Adds no members, so only its distinct type sets it apart from a plain Pane.
''' </summary>
Public Class GatewayStatusPane
    Inherits Pane



End Class

Public Class EPlexOperationPane
    Inherits Pane

    <Xml.Serialization.XmlAttribute()>
    Public Property SelectedGateway As String

    <Xml.Serialization.XmlAttribute()>
    Public Property SelectedEPlexDoor As String

End Class

End Namespace
