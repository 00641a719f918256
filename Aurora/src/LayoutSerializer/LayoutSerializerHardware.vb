' Declares the types that persist docked-pane settings in a saved layout. Each type derives from
' Pane and adds the selections for one kind of pane as public read-write properties marked
' XmlAttribute. XmlSerializer writes each such property as an attribute on that type's element and
' reads it back on load. The types hold no logic of their own, so every value here moves only
' through the serializer.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Docking
Imports Telerik.Windows.Controls.Navigation
Imports Telerik.Windows.Data

Namespace LayoutSerializer
    ''' <summary>
    ''' None of the XmlAttribute markers gives a name, so each attribute is named after its
    ''' property. Renaming SelectedSite, SelectedPanel or TextMode on any of these types would leave
    ''' those values in already-saved XML unread, and they would load as defaults.
    ''' </summary>
    Public Class DoorStatusPane
        Inherits Pane

        ''' <summary>
        ''' A String left as Nothing is not written at all, and a missing attribute loads back as
        ''' Nothing, so whatever reads a loaded layout has to allow for no selection.
        ''' </summary>
        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        ''' <summary>
        ''' A Boolean is written as the schema literal true or false, and it loads as False when the
        ''' attribute is absent.
        ''' </summary>
        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    ''' <summary>
    ''' Adds no attributes of its own, so its element holds only what Pane contributes.
    ''' </summary>
    Public Class PeopleLastSeenPane
        Inherits Pane

    End Class

    Public Class ReaderStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    ''' <summary>
    ''' Stores a SelectedVideoDevice in place of the SelectedPanel that most sibling types keep.
    ''' </summary>
    Public Class CameraStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedVideoDevice() As String

    End Class

    Public Class InputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class AuxiliaryOutputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class IOCBInputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class IOCBOutputStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    ''' <summary>
    ''' Stores the widest set of attributes in this file: three selections, a photo flag and eight
    ''' integer indexes.
    ''' </summary>
    Public Class OnlineTransactionsPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedTimeZone() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property ShowPhoto() As Boolean

        ''' <summary>
        ''' An Integer attribute that is missing loads as 0. With layouts saved before an index
        ''' existed, several indexes can therefore come back equal, and any code that orders by them
        ''' must tolerate duplicates. A non-numeric value makes deserialization throw instead of
        ''' defaulting.
        ''' </summary>
        <XmlAttribute()> _
        Public Property PhotoDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property DeviceDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property PersonDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property CredentialDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property TypeDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property DateDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property PanelDisplayIndex() As Integer

        <XmlAttribute()> _
        Public Property SiteDisplayIndex() As Integer

    End Class

    Public Class PanelStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

    End Class

    ''' <summary>
    ''' Stores a SelectedBank in place of SelectedPanel, with the same rules for a missing string.
    ''' </summary>
    Public Class FloorStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedBank() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class TimeZoneStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

    End Class

    Public Class ZoneStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class ResetAntiPassbackPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

    End Class

    Public Class PanelCountPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

    End Class

    ''' <summary>
    ''' SelectedFormat is kept as free text, and nothing here limits it to known values.
    ''' </summary>
    Public Class ReaderDiagPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property SelectedFormat() As String

    End Class

    Public Class PartitionStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    Public Class AreaStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

        <XmlAttribute()> _
        Public Property TextMode() As Boolean

    End Class

    ''' <summary>
    ''' Like PeopleLastSeenPane, it declares no attributes beyond those of its base.
    ''' </summary>
    Public Class SoftwareConnectionsStatusPane
        Inherits Pane

    End Class

    ''' <summary>
    ''' Keeps OnlineTransactionsPane's site, time-zone and panel selections but none of its photo or
    ''' index settings.
    ''' </summary>
    Public Class CredentialTransactionPhotosPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property SelectedSite() As String

        <XmlAttribute()> _
        Public Property SelectedTimeZone() As String

        <XmlAttribute()> _
        Public Property SelectedPanel() As String

    End Class

    ''' <summary>
    ''' The two flags are independent Booleans that both default to False, and nothing here stops
    ''' both from being saved as True.
    ''' </summary>
    Public Class VisitStatusPane
        Inherits Pane

        <XmlAttribute()> _
        Public Property TodaysVisitsOnly() As Boolean

        <XmlAttribute()> _
        Public Property PendingVisitsOnly() As Boolean

    End Class

End Namespace
