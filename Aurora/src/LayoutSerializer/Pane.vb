' Converts the panes of a docking layout to and from XML-serializable records, so a user's
' dashboard of status widgets can be saved and rebuilt. CreateFromRadPane looks at the exact
' runtime type of a widget, creates the matching Pane subclass and copies the widget's selections
' as strings. Sites are saved by ToString, and panels, banks, door groups and video devices mostly
' by Name. It then copies the docking flags shared by every pane. GetRadPane reverses this: it
' needs a ValvivioPrincipal on the current thread, checks a role for most widget kinds, rebuilds
' the widget and turns the saved strings back into objects from the principal's sites or the
' application settings. Flags travel as "True"/"False" strings, so a missing attribute falls back
' to the default chosen in GetRadPane.
Imports System.ComponentModel
Imports System.Threading
Imports System.Windows
Imports System.Xml.Serialization
Imports Telerik.Windows.Controls
Imports Telerik.Windows.Controls.Docking
Imports Valvivio.Enums

Namespace LayoutSerializer
''' <summary>
''' Base record for one saved pane. The subclasses created in CreateFromRadPane carry the
''' widget-specific fields. GetRadPane is Overridable and branches on Me.GetType(), so the runtime
''' class of the deserialized object decides which widget is rebuilt.
''' </summary>
Public Class Pane
    ''' <summary>
    ''' Written only when the source pane had the docking serialization tag set locally. On restore
    ''' it is applied only when it is non-blank, so an omitted attribute leaves the new pane
    ''' untagged.
    ''' </summary>
    <XmlAttribute()>
    Public Property SerializationTag() As String

    ''' <summary>
    ''' XmlSerializer leaves out an attribute whose value equals its DefaultValue, so a pinned pane
    ''' writes no IsPinned attribute. GetRadPane reads a blank value as True to match this.
    ''' </summary>
    <XmlAttribute(), DefaultValue("True")>
    Public Property IsPinned() As String

    ''' <summary>
    ''' Default "False" matches GetRadPane, which treats a missing or blank IsHidden as not hidden.
    ''' </summary>
    <XmlAttribute(), DefaultValue("False")>
    Public Property IsHidden() As String

    ''' <summary>
    ''' Has no DefaultValue, so it is written whenever it is set. CreateFromRadPane always sets it
    ''' from a Boolean, giving "True" or "False".
    ''' </summary>
    <XmlAttribute()>
    Public Property IsDockable() As String

    ''' <summary>
    ''' For the typed widgets this holds the Title member of the pane's title object. For panes that
    ''' reach Case Else it holds Title.ToString().
    ''' </summary>
    <XmlAttribute()>
    Public Property Title() As String

    ''' <summary>
    ''' Holds the header content of the pane converted to a string. GetRadPane applies it only when
    ''' it is non-blank.
    ''' </summary>
    <XmlAttribute()>
    Public Property Header() As String

    ''' <summary>
    ''' CanUserClose, CanUserPin, CanDockInDocumentHost and CanFloat follow the IsPinned pattern:
    ''' default "True", left out of the XML when True, and restored as True when blank.
    ''' </summary>
    <XmlAttribute(), DefaultValue("True")>
    Public Property CanUserClose() As String

    <XmlAttribute(), DefaultValue("True")>
    Public Property CanUserPin() As String

    <XmlAttribute(), DefaultValue("True")>
    Public Property CanDockInDocumentHost() As String

    <XmlAttribute(), DefaultValue("True")>
    Public Property CanFloat() As String

    ''' <summary>
    ''' The default of 0 keeps zero sizes out of the XML. GetRadPane does not apply AutoHideWidth or
    ''' AutoHideHeight; it clears the pane's local auto-hide sizes instead.
    ''' </summary>
    <XmlAttribute(), DefaultValue(0)>
    Public Property AutoHideWidth() As Double

    <XmlAttribute(), DefaultValue(0)>
    Public Property AutoHideHeight() As Double

    ''' <summary>
    ''' Snapshots a live widget into a serializable record. The first block picks the subclass and
    ''' copies widget-specific state. The second block, after End Select, copies the docking flags
    ''' common to every pane type.
    ''' </summary>
    Public Shared Function CreateFromRadPane(existingRadPane As RadPane) As Pane
        Dim pane As Pane

        ' Select Case with GetType compares Type objects for equality, so only exact types match.
        ' A class derived from one of these widgets falls to Case Else and is saved as a plain
        ' Pane without its selections.
        Select Case existingRadPane.GetType()
            Case GetType(DoorStatusWidget)
                pane = New DoorStatusPane()
                pane.Title = existingRadPane.Title.Title
                ' A missing selection is stored as an empty string instead of Nothing. The site is
                ' saved by ToString and the panel by Name, and GetRadPane matches them back the
                ' same way (site ToString, panel Name).
                CType(pane, DoorStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, DoorStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                ' TextMode is not a RadPane member, so both objects are cast to their concrete
                ' types. The cast cannot fail here because the Case already proved the exact type.
                CType(pane, DoorStatusPane).TextMode = CType(existingRadPane, DoorStatusWidget).TextMode
            ' This widget carries no selections, so only the title is saved. The same holds for
            ' SoftwareConnectionsWidget and GatewayStatusWidget.
            Case GetType(PeopleLastSeenStatusWidget)
                pane = New PeopleLastSeenPane()
                pane.Title = existingRadPane.Title.Title
            Case GetType(ReaderStatusWidget)
                pane = New ReaderStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, ReaderStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, ReaderStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, ReaderStatusPane).TextMode = CType(existingRadPane, ReaderStatusWidget).TextMode
            Case GetType(CameraStatusWidget)
                pane = New CameraStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, CameraStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                ' For cameras the second selection is a video device, saved by Name and looked up
                ' again in the restored site's VideoDevices.
                CType(pane, CameraStatusPane).SelectedVideoDevice = If(existingRadPane.Title.SelectedVideoDevice Is Nothing, "", existingRadPane.Title.SelectedVideoDevice.Name.ToString())
            Case GetType(InputStatusWidget)
                pane = New InputStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, InputStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, InputStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, InputStatusPane).TextMode = CType(existingRadPane, InputStatusWidget).TextMode
            Case GetType(AuxiliaryOutputStatusWidget)
                pane = New AuxiliaryOutputStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, AuxiliaryOutputStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, AuxiliaryOutputStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, AuxiliaryOutputStatusPane).TextMode = CType(existingRadPane, AuxiliaryOutputStatusWidget).TextMode
            Case GetType(IOCBInputStatusWidget)
                pane = New IOCBInputStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, IOCBInputStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, IOCBInputStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, IOCBInputStatusPane).TextMode = CType(existingRadPane, IOCBInputStatusWidget).TextMode
            Case GetType(IOCBOutputStatusWidget)
                pane = New IOCBOutputStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, IOCBOutputStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, IOCBOutputStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, IOCBOutputStatusPane).TextMode = CType(existingRadPane, IOCBOutputStatusWidget).TextMode
            Case GetType(OnlineTransactionWidget)
                pane = New OnlineTransactionsPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, OnlineTransactionsPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                ' The time zone is saved by its Id. GetRadPane turns a non-empty Id back into a
                ' TimeZoneInfo with FindSystemTimeZoneById.
                CType(pane, OnlineTransactionsPane).SelectedTimeZone = existingRadPane.Title.SelectedTimeZone.Id
                ' Here the selected location is saved with ToString instead of Name. On restore,
                ' the string is compared with panel names first and then with door group names, so
                ' either kind of location can be selected.
                CType(pane, OnlineTransactionsPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.ToString())
                CType(pane, OnlineTransactionsPane).ShowPhoto = CType(existingRadPane, OnlineTransactionWidget).ShowPhoto
                ' The nine display-index values are copied one to one. GetRadPane copies the same
                ' nine back, outside its title check.
                CType(pane, OnlineTransactionsPane).PhotoDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).PhotoDisplayIndex
                CType(pane, OnlineTransactionsPane).DeviceDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).DeviceDisplayIndex
                CType(pane, OnlineTransactionsPane).PersonDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).PersonDisplayIndex
                CType(pane, OnlineTransactionsPane).CredentialDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).CredentialDisplayIndex
                CType(pane, OnlineTransactionsPane).TypeDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).TypeDisplayIndex
                CType(pane, OnlineTransactionsPane).DateDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).DateDisplayIndex
                CType(pane, OnlineTransactionsPane).PanelDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).PanelDisplayIndex
                CType(pane, OnlineTransactionsPane).SiteDisplayIndex = CType(existingRadPane, OnlineTransactionWidget).SiteDisplayIndex
            Case GetType(PanelStatusWidget)
                pane = New PanelStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, PanelStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
            Case GetType(FloorStatusWidget)
                pane = New FloorStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, FloorStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                ' The floor widget's second selection is a bank, saved by Name and matched against
                ' the restored site's Banks.
                CType(pane, FloorStatusPane).SelectedBank = If(existingRadPane.Title.SelectedBank Is Nothing, "", existingRadPane.Title.SelectedBank.Name.ToString())
                CType(pane, FloorStatusPane).TextMode = CType(existingRadPane, FloorStatusWidget).TextMode
            Case GetType(TimeZoneStatusWidget)
                pane = New TimeZoneStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, TimeZoneStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, TimeZoneStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
            Case GetType(ZoneStatusWidget)
                pane = New ZoneStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, ZoneStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, ZoneStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, ZoneStatusPane).TextMode = CType(existingRadPane, ZoneStatusWidget).TextMode
            Case GetType(ResetAntiPassbackWidget)
                pane = New ResetAntiPassbackPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, ResetAntiPassbackPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
            Case GetType(PanelCardCountWidget)
                pane = New PanelCountPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, PanelCountPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, PanelCountPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
            Case GetType(ReaderDiagWidget)
                pane = New ReaderDiagPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, ReaderDiagPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, ReaderDiagPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                ' The format is saved with ToString. GetRadPane parses it with Enum.Parse, so the
                ' value must be a CredentialType member name.
                CType(pane, ReaderDiagPane).SelectedFormat = If(existingRadPane.Title.SelectedFormat Is Nothing, "", existingRadPane.Title.SelectedFormat.ToString())
            Case GetType(PartitionStatusWidget)
                pane = New PartitionStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, PartitionStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, PartitionStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, PartitionStatusPane).TextMode = CType(existingRadPane, PartitionStatusWidget).TextMode
            Case GetType(AreaStatusWidget)
                pane = New AreaStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, AreaStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, AreaStatusPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.Name.ToString())
                CType(pane, AreaStatusPane).TextMode = CType(existingRadPane, AreaStatusWidget).TextMode
            Case GetType(SoftwareConnectionsWidget)
                pane = New SoftwareConnectionsStatusPane()
                pane.Title = existingRadPane.Title.Title
            Case GetType(CredentialTransactionPhotosWidget)
                pane = New CredentialTransactionPhotosPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, CredentialTransactionPhotosPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                CType(pane, CredentialTransactionPhotosPane).SelectedTimeZone = existingRadPane.Title.SelectedTimeZone.Id
                CType(pane, CredentialTransactionPhotosPane).SelectedPanel = If(existingRadPane.Title.SelectedPanel Is Nothing, "", existingRadPane.Title.SelectedPanel.ToString())
            Case GetType(VisitStatusWidget)
                pane = New VisitStatusPane()
                pane.Title = existingRadPane.Title.Title
                ' The visit filters are plain values and are copied with no lookup.
                CType(pane, VisitStatusPane).TodaysVisitsOnly = CType(existingRadPane, VisitStatusWidget).TodaysVisitsOnly
                CType(pane, VisitStatusPane).PendingVisitsOnly = CType(existingRadPane, VisitStatusWidget).PendingVisitsOnly
            Case GetType(EPlexDoorStatusWidget)
                pane = New EPlexDoorStatusPane()
                pane.Title = existingRadPane.Title.Title
                CType(pane, EPlexDoorStatusPane).SelectedSite = If(existingRadPane.Title.SelectedSite Is Nothing, "", existingRadPane.Title.SelectedSite.ToString())
                ' The door group is saved by Name and looked up again in the restored site's
                ' DoorGroups.
                CType(pane, EPlexDoorStatusPane).SelectedDoorGroup = If(existingRadPane.Title.SelectedDoorGroup Is Nothing, "", existingRadPane.Title.SelectedDoorGroup.Name.ToString())
                CType(pane, EPlexDoorStatusPane).TextMode = CType(existingRadPane, EPlexDoorStatusWidget).TextMode
            Case GetType(GatewayStatusWidget)
                pane = New GatewayStatusPane()
                pane.Title = existingRadPane.Title.Title
            Case GetType(EPlexOperationWidget)
                pane = New EPlexOperationPane()
                pane.Title = existingRadPane.Title.Title
                ' The gateway is saved with ToString. On restore it is matched against gateway
                ' Name in ApplicationSettings.Gateways, not against the principal's sites.
                CType(pane, EPlexOperationPane).SelectedGateway = If(existingRadPane.Title.SelectedGateway Is Nothing, "", existingRadPane.Title.SelectedGateway.ToString())
                CType(pane, EPlexOperationPane).SelectedEPlexDoor = If(existingRadPane.Title.SelectedEPlexDoor Is Nothing, "", existingRadPane.Title.SelectedEPlexDoor.Name.ToString())
            Case Else
                pane = New Pane()
                ' An unrecognised pane has no title object with members, so its Title value is
                ' saved through ToString.
                pane.Title = existingRadPane.Title.ToString()
        End Select

        ' ReadLocalValue returns DependencyProperty.UnsetValue when the tag was never set directly
        ' on this pane. Only a locally set tag is copied, so a tag that is unset or comes from
        ' another source is not written.
        If existingRadPane.ReadLocalValue(RadDocking.SerializationTagProperty) IsNot DependencyProperty.UnsetValue Then
            pane.SerializationTag = RadDocking.GetSerializationTag(existingRadPane)
        End If
        ' These RadPane properties are Booleans. VB's implicit conversion stores them as "True" or
        ' "False", which is the form GetRadPane later converts back with CType.
        pane.IsPinned = existingRadPane.IsPinned
        pane.IsHidden = existingRadPane.IsHidden
        pane.IsDockable = existingRadPane.IsDockable
        ' The Header is read through HeaderedContentControl, a base class of RadPane, and is
        ' converted to the String property by implicit conversion.
        pane.Header = CType(existingRadPane, System.Windows.Controls.HeaderedContentControl).Header
        pane.CanUserClose = existingRadPane.CanUserClose
        pane.CanUserPin = existingRadPane.CanUserPin
        pane.CanDockInDocumentHost = existingRadPane.CanDockInDocumentHost
        pane.CanFloat = existingRadPane.CanFloat
        ' The auto-hide sizes are copied as numbers. A value of 0 matches the DefaultValue and is
        ' left out of the XML.
        pane.AutoHideWidth = existingRadPane.AutoHideWidth
        pane.AutoHideHeight = existingRadPane.AutoHideHeight

        Return pane
    End Function

    ''' <summary>
    ''' Builds the widget described by this pane for the current user. Returns Nothing when no
    ''' ValvivioPrincipal is set on the thread or the user lacks the role for the widget.
    ''' </summary>
    Public Overridable Function GetRadPane() As RadPane
        ' Stays Nothing whenever a role check fails. The check after End Select then returns
        ' Nothing, so no docking flags are applied.
        Dim radPane As RadPane = Nothing
        ' TryCast gives Nothing when the thread principal is missing or of another type, and the
        ' method returns at once. Every widget kind, including those without a role check, depends
        ' on this principal.
        Dim principal As ValvivioPrincipal = TryCast(Thread.CurrentPrincipal, ValvivioPrincipal)

        If principal Is Nothing Then Return Nothing

        ' Branches on the runtime type of this record. This mirrors the exact-type matching in
        ' CreateFromRadPane, so each saved subclass rebuilds its own widget.
        Select Case Me.GetType()
            Case GetType(DoorStatusPane)
                ' Each widget kind is gated by a role name. Door, reader and EPlex door status
                ' share "View-DoorStatus".
                If principal.IsInRole("View-DoorStatus") Then
                    radPane = New DoorStatusWidget()
                    ' The site and panel are restored only when a title was saved. If the title is
                    ' blank, the widget keeps its default selections, but TextMode is still
                    ' applied below.
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        ' Sites are searched only in principal.Sites, and the match compares
                        ' ToString against the saved string. A saved site that the current user no
                        ' longer has leaves SelectedSite untouched, and the panel lookup is
                        ' skipped.
                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, DoorStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            ' The panel name is searched only within the site just restored, so a
                            ' saved panel is found only while it still belongs to that site. The
                            ' first panel with that exact name (case-sensitive) wins.
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, DoorStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, DoorStatusWidget).TextMode = CType(Me, DoorStatusPane).TextMode
                End If
            Case GetType(PeopleLastSeenPane)
                If principal.IsInRole("View-People") Then
                    radPane = New PeopleLastSeenStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title
                End If
            Case GetType(ReaderStatusPane)
                If principal.IsInRole("View-DoorStatus") Then
                    radPane = New ReaderStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, ReaderStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, ReaderStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, ReaderStatusWidget).TextMode = CType(Me, ReaderStatusPane).TextMode
                End If
            Case GetType(CameraStatusPane)
                ' The camera widget is built without any role check, and so are EPlexOperationPane
                ' and the Case Else branch.
                radPane = New CameraStatusWidget()
                If Not String.IsNullOrWhiteSpace(Title) Then
                    radPane.Title.Title = Title

                    Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, CameraStatusPane).SelectedSite))
                    If site IsNot Nothing Then
                        radPane.Title.SelectedSite = site
                        Dim videoDevice As VideoDevice = site.VideoDevices.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, CameraStatusPane).SelectedVideoDevice))
                        If videoDevice IsNot Nothing Then
                            radPane.Title.SelectedVideoDevice = videoDevice
                        End If
                    End If
                End If
            Case GetType(InputStatusPane)
                If principal.IsInRole("View-InputStatus") Then
                    radPane = New InputStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, InputStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, InputStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, InputStatusWidget).TextMode = CType(Me, InputStatusPane).TextMode
                End If
            Case GetType(AuxiliaryOutputStatusPane)
                If principal.IsInRole("View-OutputStatus") Then
                    radPane = New AuxiliaryOutputStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, AuxiliaryOutputStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, AuxiliaryOutputStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, AuxiliaryOutputStatusWidget).TextMode = CType(Me, AuxiliaryOutputStatusPane).TextMode
                End If
            Case GetType(IOCBInputStatusPane)
                If principal.IsInRole("View-IOCBInputStatus") Then
                    radPane = New IOCBInputStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, IOCBInputStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, IOCBInputStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, IOCBInputStatusWidget).TextMode = CType(Me, IOCBInputStatusPane).TextMode
                End If
            Case GetType(IOCBOutputStatusPane)
                If principal.IsInRole("View-IOCBOutputStatus") Then
                    radPane = New IOCBOutputStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, IOCBOutputStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = CType(radPane.Title.SelectedSite, Site).Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, IOCBOutputStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, IOCBOutputStatusWidget).TextMode = CType(Me, IOCBOutputStatusPane).TextMode
                End If
            Case GetType(OnlineTransactionsPane)
                If principal.IsInRole("View-OnlineTransactions") Then
                    radPane = New OnlineTransactionWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title
                        ' Unlike the simpler branches, this one checks for blank strings
                        ' explicitly. When the site or location cannot be resolved it also sets
                        ' the selections to Nothing instead of leaving the widget's defaults.
                        Dim selectedSiteString As String = CType(Me, OnlineTransactionsPane).SelectedSite
                        If Not String.IsNullOrWhiteSpace(selectedSiteString) Then
                            Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), selectedSiteString))
                            If site IsNot Nothing Then
                                radPane.Title.SelectedSite = site
                                Dim selectedLocationString As String = CType(Me, OnlineTransactionsPane).SelectedPanel
                                If Not String.IsNullOrWhiteSpace(selectedLocationString) Then
                                    Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, selectedLocationString))
                                    If panel IsNot Nothing Then
                                        radPane.Title.SelectedPanel = panel
                                    Else
                                        ' When no panel has the saved name, the same string is
                                        ' tried as a door group name. This matches how
                                        ' CreateFromRadPane saved the location with ToString, and
                                        ' the found door group goes into SelectedPanel.
                                        Dim doorgroup As DoorGroup = site.DoorGroups.FirstOrDefault(Function(x) String.Equals(x.Name, selectedLocationString))
                                        If doorgroup IsNot Nothing Then
                                            radPane.Title.SelectedPanel = doorgroup
                                        Else
                                            ' If neither a panel nor a door group matches, the
                                            ' location is cleared but the site stays selected.
                                            radPane.Title.SelectedPanel = Nothing
                                        End If
                                    End If

                                End If
                            Else
                                ' If the saved site string is not among the principal's sites,
                                ' both the site and the location are cleared, even when a location
                                ' was saved.
                                radPane.Title.SelectedSite = Nothing
                                radPane.Title.SelectedPanel = Nothing
                            End If

                        Else
                            radPane.Title.SelectedSite = Nothing
                            radPane.Title.SelectedPanel = Nothing
                        End If

                        ' Example: a saved Id is passed to FindSystemTimeZoneById, which throws
                        ' TimeZoneNotFoundException if the machine has no zone with that Id. An
                        ' empty value selects TimeZoneInfo.Local.
                        If Not String.IsNullOrEmpty(CType(Me, OnlineTransactionsPane).SelectedTimeZone) Then
                            radPane.Title.SelectedTimeZone = TimeZoneInfo.FindSystemTimeZoneById(CType(Me, OnlineTransactionsPane).SelectedTimeZone)
                        Else
                            radPane.Title.SelectedTimeZone = TimeZoneInfo.Local
                        End If
                    End If
                    ' The photo flag and display indices are applied whether or not a title was
                    ' saved, so the widget's layout options survive a blank title.
                    CType(radPane, OnlineTransactionWidget).ShowPhoto = CType(Me, OnlineTransactionsPane).ShowPhoto
                    CType(radPane, OnlineTransactionWidget).PhotoDisplayIndex = CType(Me, OnlineTransactionsPane).PhotoDisplayIndex
                    CType(radPane, OnlineTransactionWidget).DeviceDisplayIndex = CType(Me, OnlineTransactionsPane).DeviceDisplayIndex
                    CType(radPane, OnlineTransactionWidget).PersonDisplayIndex = CType(Me, OnlineTransactionsPane).PersonDisplayIndex
                    CType(radPane, OnlineTransactionWidget).CredentialDisplayIndex = CType(Me, OnlineTransactionsPane).CredentialDisplayIndex
                    CType(radPane, OnlineTransactionWidget).TypeDisplayIndex = CType(Me, OnlineTransactionsPane).TypeDisplayIndex
                    CType(radPane, OnlineTransactionWidget).DateDisplayIndex = CType(Me, OnlineTransactionsPane).DateDisplayIndex
                    CType(radPane, OnlineTransactionWidget).PanelDisplayIndex = CType(Me, OnlineTransactionsPane).PanelDisplayIndex
                    CType(radPane, OnlineTransactionWidget).SiteDisplayIndex = CType(Me, OnlineTransactionsPane).SiteDisplayIndex
                End If
            Case GetType(PanelStatusPane)
                If principal.IsInRole("View-PanelStatus") Then
                    radPane = New PanelStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, PanelStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                        End If
                    End If
                End If
            Case GetType(FloorStatusPane)
                If principal.IsInRole("View-FloorStatus") Then
                    radPane = New FloorStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, FloorStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim bank As Bank = site.Banks.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, FloorStatusPane).SelectedBank))
                            If bank IsNot Nothing Then
                                radPane.Title.SelectedBank = bank
                            End If
                        End If
                    End If
                    CType(radPane, FloorStatusWidget).TextMode = CType(Me, FloorStatusPane).TextMode
                End If
            Case GetType(TimeZoneStatusPane)
                ' The time zone status widget is gated by the "View-ScheduleStatus" role, not by a
                ' role named after time zones.
                If principal.IsInRole("View-ScheduleStatus") Then
                    radPane = New TimeZoneStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, TimeZoneStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, TimeZoneStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                End If
            Case GetType(ZoneStatusPane)
                If principal.IsInRole("View-IntrusionZoneStatus") Then
                    radPane = New ZoneStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, ZoneStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, ZoneStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, ZoneStatusWidget).TextMode = CType(Me, ZoneStatusPane).TextMode
                End If
            Case GetType(ResetAntiPassbackPane)
                ' Reset anti-passback, panel count and reader diagnostics all use the
                ' "View-PanelStatus" role.
                If principal.IsInRole("View-PanelStatus") Then
                    radPane = New ResetAntiPassbackWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, ResetAntiPassbackPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                        End If
                    End If
                End If
            Case GetType(PanelCountPane)
                If principal.IsInRole("View-PanelStatus") Then
                    radPane = New PanelCardCountWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, PanelCountPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, PanelCountPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If

                End If
            Case GetType(ReaderDiagPane)
                If principal.IsInRole("View-PanelStatus") Then
                    radPane = New ReaderDiagWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, ReaderDiagPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, ReaderDiagPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    ' This check sits outside the title check. Example: an empty SelectedFormat
                    ' gives CType(0, CredentialType). A name that is not a CredentialType member
                    ' makes Enum.Parse throw ArgumentException.
                    If Not String.IsNullOrEmpty(CType(Me, ReaderDiagPane).SelectedFormat) Then
                        radPane.Title.SelectedFormat = CType(System.Enum.Parse(GetType(CredentialType), CType(Me, ReaderDiagPane).SelectedFormat), CredentialType)
                    Else
                        radPane.Title.SelectedFormat = CType(0, CredentialType)
                    End If
                End If
            Case GetType(PartitionStatusPane)
                If principal.IsInRole("View-IntrusionPartitionStatus") Then
                    radPane = New PartitionStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, PartitionStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site
                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, PartitionStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, PartitionStatusWidget).TextMode = CType(Me, PartitionStatusPane).TextMode
                End If
            Case GetType(AreaStatusPane)
                If principal.IsInRole("View-IntrusionAreaStatus") Then
                    radPane = New AreaStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title

                        Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, AreaStatusPane).SelectedSite))
                        If site IsNot Nothing Then
                            radPane.Title.SelectedSite = site

                            Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, AreaStatusPane).SelectedPanel))
                            If panel IsNot Nothing Then
                                radPane.Title.SelectedPanel = panel
                            End If
                        End If
                    End If
                    CType(radPane, AreaStatusWidget).TextMode = CType(Me, AreaStatusPane).TextMode
                End If
            Case GetType(SoftwareConnectionsStatusPane)
                If principal.IsInRole("View-SoftwareConnectionsStatus") Then
                    radPane = New SoftwareConnectionsWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title
                End If
            Case GetType(CredentialTransactionPhotosPane)
                If principal.IsInRole("View-OnlineTransactions") Then
                    radPane = New CredentialTransactionPhotosWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then
                        radPane.Title.Title = Title
                        ' Follows the online-transactions pattern with two differences: there is
                        ' no door group fallback for the location, and a blank site string leaves
                        ' the selections unchanged.
                        Dim selectedSiteString As String = CType(Me, CredentialTransactionPhotosPane).SelectedSite
                        If Not String.IsNullOrWhiteSpace(selectedSiteString) Then
                            Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), selectedSiteString))
                            If site IsNot Nothing Then
                                radPane.Title.SelectedSite = site
                                Dim selectedLocationString As String = CType(Me, CredentialTransactionPhotosPane).SelectedPanel
                                If Not String.IsNullOrWhiteSpace(selectedLocationString) Then
                                    Dim panel As Panel = site.Panels.FirstOrDefault(Function(x) String.Equals(x.Name, selectedLocationString))
                                    If panel IsNot Nothing Then
                                        radPane.Title.SelectedPanel = panel
                                    Else
                                        radPane.Title.SelectedPanel = Nothing
                                    End If

                                End If
                            Else
                                radPane.Title.SelectedSite = Nothing
                                radPane.Title.SelectedPanel = Nothing
                            End If
                        End If
                        ' Uses the same time zone rule as online transactions: a non-empty Id goes
                        ' through FindSystemTimeZoneById, and an empty one falls back to
                        ' TimeZoneInfo.Local.
                        If Not String.IsNullOrEmpty(CType(Me, CredentialTransactionPhotosPane).SelectedTimeZone) Then
                            radPane.Title.SelectedTimeZone = TimeZoneInfo.FindSystemTimeZoneById(CType(Me, CredentialTransactionPhotosPane).SelectedTimeZone)
                        Else
                            radPane.Title.SelectedTimeZone = TimeZoneInfo.Local
                        End If
                    End If


                End If
            Case GetType(VisitStatusPane)
                If principal.IsInRole("View-Visits") Then
                    radPane = New VisitStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title
                    ' The visit filters are applied outside any title check, like TextMode in the
                    ' other branches.
                    CType(radPane, VisitStatusWidget).TodaysVisitsOnly = CType(Me, VisitStatusPane).TodaysVisitsOnly
                    CType(radPane, VisitStatusWidget).PendingVisitsOnly = CType(Me, VisitStatusPane).PendingVisitsOnly

                End If
            Case GetType(EPlexDoorStatusPane)
                If principal.IsInRole("View-DoorStatus") Then
                    radPane = New EPlexDoorStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title

                    ' Unlike most branches, the site and door group are restored even when no
                    ' title was saved.
                    Dim site As Site = principal.Sites.FirstOrDefault(Function(x) String.Equals(x.ToString(), CType(Me, EPlexDoorStatusPane).SelectedSite))
                    If site IsNot Nothing Then
                        radPane.Title.SelectedSite = site

                        Dim doorgroup As DoorGroup = site.DoorGroups.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, EPlexDoorStatusPane).SelectedDoorGroup))
                        If doorgroup IsNot Nothing Then
                            radPane.Title.SelectedDoorGroup = doorgroup
                        End If
                    End If
                    CType(radPane, EPlexDoorStatusWidget).TextMode = CType(Me, EPlexDoorStatusPane).TextMode
                End If

            Case GetType(GatewayStatusPane)
                If principal.IsInRole("View-GatewayStatus") Then
                    radPane = New GatewayStatusWidget()
                    If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title
                End If
            Case GetType(EPlexOperationPane)
                ' Built without a role check. The gateway is resolved from
                ' ApplicationSettings.Gateways by Name instead of from the principal's sites.
                radPane = New EPlexOperationWidget()
                If Not String.IsNullOrWhiteSpace(Title) Then radPane.Title.Title = Title
                Dim gateway As Gateway = ApplicationSettings.Gateways.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, EPlexOperationPane).SelectedGateway))
                If gateway IsNot Nothing Then
                    radPane.Title.SelectedGateway = gateway

                    Dim door As EPlexDoor = gateway.AssignedDoors.FirstOrDefault(Function(x) String.Equals(x.Name, CType(Me, EPlexOperationPane).SelectedEPlexDoor))
                    If door IsNot Nothing Then
                        radPane.Title.SelectedEPlexDoor = door
                    Else
                        ' When the saved door is not among the gateway's assigned doors, the
                        ' application resource keyed "AllEPlexDoorsComboBoxItem" is selected.
                        ' FindResource throws if that key cannot be found.
                        radPane.Title.SelectedEPlexDoor = Application.Current.FindResource("AllEPlexDoorsComboBoxItem")
                    End If
                Else
                    ' An unknown or blank gateway resets both selections to the application's
                    ' "All" resource items, so the door choice is never kept without a gateway.
                    radPane.Title.SelectedGateway = Application.Current.FindResource("AllGatewaysComboBoxItem")
                    radPane.Title.SelectedEPlexDoor = Application.Current.FindResource("AllEPlexDoorsComboBoxItem")
                End If
            Case Else
                ' A plain RadPane has no title object, so the saved string becomes its Title
                ' directly.
                radPane = New RadPane()
                If Not String.IsNullOrWhiteSpace(Title) Then
                    radPane.Title = Title
                End If
        End Select

        ' A failed role check ends the method here. Callers must handle a Nothing result and skip
        ' the pane.
        If radPane Is Nothing Then Return Nothing

        ' A blank tag is skipped, so an untagged source pane also produces an untagged restored
        ' pane.
        If Not String.IsNullOrWhiteSpace(SerializationTag) Then
            RadDocking.SetSerializationTag(radPane, SerializationTag)
        End If

        ' Example: Nothing or "" gives True, which matches the DefaultValue. "False" gives False.
        ' A value that is not a Boolean string makes CType throw InvalidCastException.
        radPane.IsPinned = String.IsNullOrWhiteSpace(IsPinned) OrElse CType(IsPinned, Boolean)
        ' Blank means not hidden, the reverse of the IsPinned rule, matching the "False" default
        ' for IsHidden.
        radPane.IsHidden = Not String.IsNullOrWhiteSpace(IsHidden) AndAlso CType(IsHidden, Boolean)

        ' IsDockable is converted directly, with no blank fallback. It therefore needs to hold a
        ' Boolean string, which CreateFromRadPane always writes.
        If Not CType(IsDockable, Boolean) Then
            'this will set the pane to float only and also call .MakeFloatingOnly() that disables docking for whole layout.
            radPane.MakeFloatingOnly()
        End If

        ' The header is set only when it is non-blank, so the new pane otherwise keeps its own
        ' header.
        If Not String.IsNullOrWhiteSpace(Header) Then radPane.Header = Header
        ' The four permission flags use the same rule as IsPinned: blank gives True, otherwise the
        ' string is converted with CType.
        radPane.CanUserClose = String.IsNullOrWhiteSpace(CanUserClose) OrElse CType(CanUserClose, Boolean)
        radPane.CanUserPin = String.IsNullOrWhiteSpace(CanUserPin) OrElse CType(CanUserPin, Boolean)
        radPane.CanDockInDocumentHost = String.IsNullOrWhiteSpace(CanDockInDocumentHost) OrElse CType(CanDockInDocumentHost, Boolean)
        radPane.CanFloat = String.IsNullOrWhiteSpace(CanFloat) OrElse CType(CanFloat, Boolean)
        ' ClearValue removes any local value, so both auto-hide sizes fall back to the values the
        ' docking control or its style supplies.
        radPane.ClearValue(RadPane.AutoHideHeightProperty)
        radPane.ClearValue(RadPane.AutoHideWidthProperty)

        ' Returns the widget fully configured but not yet placed in any docking container.
        Return radPane
    End Function
End Class
End Namespace
