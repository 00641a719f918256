' Holds a card template's items, background and measurement unit in a form XmlSerializer can read
' and write, with the unit stored as an attribute on the root element.
Imports System.Xml.Serialization
Imports System.Xml
Imports Valvivio.Enums

<XmlRoot("SerializableTemplate")>
Public Class SerializableTemplate

    <XmlArray> _
    Public Property MapItems As Generic.List(Of TemplateItem)

    <XmlElement("SerializedBackground")> _
    Public Property SerializedBackground As String

    <XmlElement("BackgroundColor")> _
    Public Property BackgroundColor As Windows.Media.Color

    <XmlAttribute("Unit")> _
    Public Property Unit As MeasurementUnit

    <XmlElement("CardTemplateType")> _
    Public Property CardTemplateType As CardTemplateType

    Public Sub New()
        ' Starts with an empty list so items can be added without a null check.
        MapItems = New Generic.List(Of TemplateItem)
    End Sub

End Class
