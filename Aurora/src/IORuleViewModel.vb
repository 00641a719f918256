' Edits one IORule by letting the user pick an output site, then an ACU on that site, then an
' output device on that ACU, with each choice written straight into the rule. Choosing a site
' clears the chosen ACU, the output and the panel list. Choosing an ACU clears the output and the
' output list, so the dependent lists rebuild on their next read. The input choices come from the
' parent view model's own ACU.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports Valvivio.Enums

Friend Class IORuleViewModel
    Inherits ViewModelBase

    ''' <summary>
    ''' Shared argument objects, reused for every notification of these properties across all
    ''' instances.
    ''' </summary>
    Public Shared SiteChangedEventArgs As New PropertyChangedEventArgs("SelectedSite")
    Public Shared ACUChangedEventArgs As New PropertyChangedEventArgs("SelectedACU")
    Public Shared OutputChangedEventArgs As New PropertyChangedEventArgs("SelectedOutput")
    Public Shared OptionalOutputsChangedEventArgs As New PropertyChangedEventArgs("OptionalOutputs")
    Public Shared PanelOptionsChangedEventArgs As New PropertyChangedEventArgs("PanelOptions")

    Public Sub New(ioRule As IORule, parent As ACUViewModel)
        _ioRule = ioRule
        _parent = parent
        ' The site and ACU are seeded only when the rule's output panel is an ACU; the site is
        ' that panel's Parent, cast to Site.
        If ioRule.OutputPanel IsNot Nothing AndAlso TypeOf ioRule.OutputPanel Is ACU Then
            _site = DirectCast(ioRule.OutputPanel.Parent, Site)
            _acu = ioRule.OutputPanel
        End If
        If ioRule.Output IsNot Nothing Then
            _output = ioRule.Output
        End If
    End Sub

    Private WithEvents _ioRule As IORule
    Public Property IORule As IORule
        Get
            Return _ioRule
        End Get
        Set(value As IORule)
            _ioRule = value
        End Set
    End Property

    Private _parent As ACUViewModel
    Public ReadOnly Property Parent As ACUViewModel
        Get
            Return _parent
        End Get
    End Property

    Private _site As Site

    Public Property SelectedSite As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            _site = value

            ' Writes through to the rule, then raises each dependent change so that bound lists
            ' and selections refresh in order.
            _ioRule.OutputSite = value
            RaisePropertyChangedEvent(Me, SiteChangedEventArgs)

            _acu = Nothing
            RaisePropertyChangedEvent(Me, ACUChangedEventArgs)

            _output = Nothing
            RaisePropertyChangedEvent(Me, OutputChangedEventArgs)

            ' Emptying the list makes PanelOptions rebuild from the new site on its next read.
            _panelOptions.Clear()
            RaisePropertyChangedEvent(Me, PanelOptionsChangedEventArgs)

        End Set
    End Property

    Private _acu As ACU

    Public Property SelectedACU As ACU
        Get
            Return _acu
        End Get
        Set(value As ACU)
            _acu = value

            _ioRule.OutputPanel = value
            RaisePropertyChangedEvent(Me, ACUChangedEventArgs)

            _output = Nothing
            RaisePropertyChangedEvent(Me, OutputChangedEventArgs)

            ' Emptying the list makes OptionalOutputs rebuild from the new ACU on its next read.
            _outputs.Clear()
            RaisePropertyChangedEvent(Me, OptionalOutputsChangedEventArgs)
        End Set
    End Property

    Private _output As Device
    Public Property SelectedOutput As Device
        Get
            Return _output
        End Get
        Set(value As Device)
            _output = value

            _ioRule.Output = value
            RaisePropertyChangedEvent(Me, OutputChangedEventArgs)
        End Set
    End Property

    Private _panelOptions As New ObservableCollection(Of ACU)
    Public ReadOnly Property PanelOptions As ObservableCollection(Of ACU)
        Get
            ' Reads the selected site's panels, so a site must be set first; if no panel
            ' qualifies, the list stays empty and the scan repeats on every read.
            If _panelOptions.Count = 0 Then
                For Each rdr As Panel In _site.Panels.Where(Function(x) TypeOf x Is ACU)
                    If rdr.PanelType <> PanelType.Intellireader AndAlso rdr.PanelType <> PanelType.Spectra AndAlso rdr.PanelType <> PanelType.TouchAccs AndAlso rdr.PanelType <> PanelType.SoftwareHouse Then
                        _panelOptions.Add(DirectCast(rdr, ACU))
                    End If
                Next
            End If
            Return _panelOptions
        End Get
    End Property

    Private _outputs As New ObservableCollection(Of TogglableDevice)
    Public ReadOnly Property OptionalOutputs As ObservableCollection(Of TogglableDevice)
        Get
            If _outputs.Count = 0 AndAlso Me.SelectedACU IsNot Nothing Then
                ' Auxiliary outputs numbered above 8, sorted by name, come before all IOCB
                ' outputs, also sorted by name; for example, an auxiliary output named Z is listed
                ' ahead of an IOCB named A.
                For Each auxop As AuxiliaryOutput In Me.SelectedACU.AuxiliaryOutputs.Where(Function(x) x.Number > 8).OrderBy(Function(x) x.Name)
                    _outputs.Add(auxop)
                Next

                For Each ioCB As IOCB In Me.SelectedACU.IOCBOutputs.OrderBy(Function(x) x.Name)
                    _outputs.Add(ioCB)
                Next
            End If
            Return _outputs
        End Get
    End Property

    ''' <summary>
    ''' The devices IORule.Input accepts: the doors, inputs and IOCB inputs of the rule's own ACU.
    ''' </summary>
    Public ReadOnly Property InputOptions As IEnumerable(Of Device)
        Get
            Dim acu As ACU = _parent.ACU
            ' Lists that are Nothing are skipped, and a new list is built on each read, so later
            ' changes to the ACU show on the next access.
            Return New IEnumerable() {acu.Doors, acu.Inputs, acu.IOCBInputs}.Where(Function(list) list IsNot Nothing).SelectMany(Function(list) list.Cast(Of Device)).ToList()
        End Get
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean
        Return True
    End Function
End Class
