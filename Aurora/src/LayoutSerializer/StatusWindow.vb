' Builds the XML-serializable snapshot of a status window: its restore bounds as text, its docking
' layout, and its blacklisted widget names. Building the layout through
' Docking.CreateFromRadDocking also removes empty pane groups from the live docking area.
Imports System.ComponentModel
Imports System.Xml.Serialization

Namespace LayoutSerializer

    <XmlRoot(NameOf(StatusWindow))>
    Public Class StatusWindow

#Region "PROPERTIES"

        ''' <summary>
        ''' XmlSerializer leaves this attribute out when the value equals this default.
        ''' </summary>
        <XmlAttribute()>
        <DefaultValue("256,192,512,384")>
        Public Property RestoreBounds As String

        <XmlArray()>
        Public Property WidgetBlacklist As String()

        <XmlElement()>
        Public Property Docking As Docking

#End Region

#Region "METHODS"

        ''' <summary>
        ''' Static constructor that allows a StatusWindow to be created from an existing StatusDock.
        ''' </summary>
        ''' <param name="existingStatusDock">The StatusDock used to create the StatusWindow.</param>
        ''' <returns>A new StatusWindow.</returns>
        Public Shared Function CreateFromWindow(existingStatusDock As StatusDock) As StatusWindow
            Dim returnWindow As StatusWindow = New StatusWindow

            ' Formatting with invariant culture and then swapping ";" for "," stores the bounds in
            ' the same comma-separated form as the default.
            returnWindow.RestoreBounds = existingStatusDock.ParentWindow.RestoreBounds.ToString(System.Globalization.CultureInfo.InvariantCulture).Replace(";", ",")
            returnWindow.Docking = Docking.CreateFromRadDocking(existingStatusDock.WidgetArea)
            ' With no blacklisted widgets this becomes ReDim (-1), which gives an empty array
            ' rather than Nothing.
            ReDim returnWindow.WidgetBlacklist(existingStatusDock.BlacklistedWidgets.Count - 1)
            For widgetIndex As Integer = 0 To existingStatusDock.BlacklistedWidgets.Count - 1
                returnWindow.WidgetBlacklist(widgetIndex) = existingStatusDock.BlacklistedWidgets(widgetIndex)
            Next
            Return returnWindow

        End Function

#End Region

    End Class

End Namespace
