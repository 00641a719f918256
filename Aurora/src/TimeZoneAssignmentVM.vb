''' <summary>
''' Gathers a Site's doors, auxiliary outputs, inputs, readers, IOCB inputs and outputs, door-group
''' doors and floors into flat observable lists for data binding, by walking the site's panels,
''' banks and door groups. Each list getter fills its backing collection lazily, only while that
''' collection is empty and a site is set, and otherwise returns what it already holds. Assigning
''' Site clears every non-empty list, has its own getter refill it from the new site, then raises
''' change notifications for Site and every list. Refresh asks the site's panels, banks and door
''' groups to refresh their children but does not rebuild or re-announce these lists.
''' </summary>
Friend Class TimeZoneAssignmentVM
    Inherits ViewModelBase
    Private _selectAllReaders As Boolean
    Private _selectAllDoors As Boolean
    Private _selectAllAuxOutputs As Boolean
    Private _selectAllInputs As Boolean
    Private _selectAllIOCBInputs As Boolean
    Private _selectAllIOCBOutputs As Boolean
    Private _site As Site
    ''' <summary>
    ''' Doors, outputs, inputs, readers and IOCB points are all stored under the one element type
    ''' TogglableDevice, so each getter adds its specific device objects straight into these
    ''' collections.
    ''' </summary>
    Private _doorTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _auxOutputTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _inputTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _readerTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _IOCBInputTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _IOCBOutputTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _ePlexDoorTZAssignments As New ObjectModel.ObservableCollection(Of TogglableDevice)
    Private _floors As New ObjectModel.ObservableCollection(Of Floor)
    ''' <summary>
    ''' These event-argument instances are built once and reused on every Site assignment, while the
    ''' EPlexDoorTZAssignments and Floors arguments are created anew on each raise.
    ''' </summary>
    Private DoorTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("DoorTZAssignments")
    Private AuxOutputTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("AuxOutputTZAssignments")
    Private InputTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("InputTZAssignments")
    Private ReaderTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("ReaderTZAssignments")
    Private IOCBInputTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("IOCBInputTZAssignments")
    Private IOCBOutputTZAssignmentsPropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("IOCBOutputTZAssignments")
    Private SitePropertyChanged As New System.ComponentModel.PropertyChangedEventArgs("Site")
    Public ReadOnly Property DoorTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _doorTZAssignments Is Nothing Then _doorTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            ' An empty collection is the only cache test, so a site that has no doors is rescanned
            ' on every read; `And` evaluates both operands, which is harmless here because Site
            ' only returns a field.
            If _doorTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.Panels IsNot Nothing Then
                    ' Non-ACU panels are filtered out before the cast, so CType never meets
                    ' another panel type; for example, panels holding ACUs with 4 and 2 doors plus
                    ' one other panel give 6 entries, in panel order.
                    For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                        If acu.Doors IsNot Nothing Then
                            For Each door As Door In acu.Doors
                                _doorTZAssignments.Add(door)
                            Next
                        End If
                    Next
                End If
            End If
            Return _doorTZAssignments
        End Get
    End Property

    Public ReadOnly Property AuxOutputTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _auxOutputTZAssignments Is Nothing Then _auxOutputTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _auxOutputTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.Panels IsNot Nothing Then
                    For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                        If acu.AuxiliaryOutputs IsNot Nothing Then
                            For Each auxOutput As AuxiliaryOutput In acu.AuxiliaryOutputs
                                _auxOutputTZAssignments.Add(auxOutput)
                            Next
                        End If
                    Next
                End If
            End If
            Return _auxOutputTZAssignments
        End Get
    End Property

    Public ReadOnly Property InputTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _inputTZAssignments Is Nothing Then _inputTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _inputTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.Panels IsNot Nothing Then
                    For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                        If acu.Inputs IsNot Nothing Then
                            For Each inpt As Input In acu.Inputs
                                _inputTZAssignments.Add(inpt)
                            Next
                        End If
                    Next
                End If
            End If
            Return _inputTZAssignments
        End Get
    End Property

    Public ReadOnly Property ReaderTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _readerTZAssignments Is Nothing Then _readerTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _readerTZAssignments.Count = 0 And Not Site Is Nothing Then
                'get reader from acu panel
                If Site.Panels IsNot Nothing Then
                    ' Readers is enumerated without a Nothing test, so every ACU reached here must
                    ' expose a Readers collection.
                    For Each acu As ACU In From x In Site.Panels() Where TypeOf x Is ACU
                        For Each reader In acu.Readers
                            _readerTZAssignments.Add(reader)
                        Next
                    Next
                End If
                'get reader from ecu panel
                If Site.Banks IsNot Nothing Then
                    ' ECU readers are appended after all ACU readers; banks whose ECUs is Nothing
                    ' are skipped, but each ECU's Readers is flattened directly, so a bank with
                    ' ECUs of 3 and 1 readers adds 4 entries.
                    For Each reader In (From b In Site.Banks Where Not b.ECUs Is Nothing From e In b.ECUs From rd In e.Readers Select rd)
                        _readerTZAssignments.Add(reader)
                    Next
                End If
            End If
            Return _readerTZAssignments
        End Get
    End Property

    Public ReadOnly Property IOCBInputTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _IOCBInputTZAssignments Is Nothing Then _IOCBInputTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _IOCBInputTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.Panels IsNot Nothing Then
                    For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                        ' ACU panels of type DoorIOCB, APC or eIOCB contribute no IOCB inputs,
                        ' even when their IOCBInputs collection is filled; the output getter below
                        ' applies the same exclusion.
                        If acu.PanelType <> Enums.PanelType.DoorIOCB AndAlso acu.PanelType <> Enums.PanelType.APC AndAlso acu.PanelType <> Enums.PanelType.eIOCB Then
                            If acu.IOCBInputs IsNot Nothing Then
                                For Each inpt As IOCB In acu.IOCBInputs
                                    _IOCBInputTZAssignments.Add(inpt)
                                Next
                            End If
                        End If
                    Next
                End If
            End If
            Return _IOCBInputTZAssignments
        End Get
    End Property

    Public ReadOnly Property IOCBOutputTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _IOCBOutputTZAssignments Is Nothing Then _IOCBOutputTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _IOCBOutputTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.Panels IsNot Nothing Then
                    For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                        If acu.PanelType <> Enums.PanelType.DoorIOCB AndAlso acu.PanelType <> Enums.PanelType.APC AndAlso acu.PanelType <> Enums.PanelType.eIOCB Then
                            If acu.IOCBOutputs IsNot Nothing Then
                                For Each out As IOCB In acu.IOCBOutputs
                                    _IOCBOutputTZAssignments.Add(out)
                                Next
                            End If
                        End If
                    Next
                End If
            End If
            Return _IOCBOutputTZAssignments
        End Get
    End Property
    Public ReadOnly Property EPlexDoorTZAssignments As ObjectModel.ObservableCollection(Of TogglableDevice)
        Get
            If _ePlexDoorTZAssignments Is Nothing Then _ePlexDoorTZAssignments = New ObjectModel.ObservableCollection(Of TogglableDevice)
            If _ePlexDoorTZAssignments.Count = 0 And Not Site Is Nothing Then
                If Site.DoorGroups IsNot Nothing Then
                    ' Door groups with no AssignedDoors are skipped, and nothing removes
                    ' duplicates, so a door assigned to two groups appears twice.
                    For Each dgdoor In (From b In Site.DoorGroups Where Not b.AssignedDoors Is Nothing From e In b.AssignedDoors Select e)
                        _ePlexDoorTZAssignments.Add(dgdoor)
                    Next
                End If
            End If

            Return _ePlexDoorTZAssignments
        End Get
    End Property

    Public ReadOnly Property Floors As ObjectModel.ObservableCollection(Of Floor)
        Get
            ' Unlike the device getters, this tests the _site field directly and never recreates
            ' _floors, so it relies on _floors still holding an instance; with no site it returns
            ' the collection unchanged.
            If Not _site Is Nothing Then
                If _floors.Count = 0 Then
                    If Not Site.Banks Is Nothing Then
                        For Each bank As Bank In Site.Banks
                            If Not bank.Floors Is Nothing Then
                                For Each floor As Floor In bank.Floors
                                    _floors.Add(floor)
                                Next
                            End If
                        Next
                    End If
                End If
            End If

            Return _floors
        End Get
    End Property
    Public Property Site As Site
        Get
            Return _site
        End Get
        Set(value As Site)
            ' The field must be stored first, because the getters called below read Site and must
            ' refill from the new site rather than the old one.
            _site = value
            If _doorTZAssignments IsNot Nothing Then
                ' Only collections that already hold items are cleared and refilled here; empty
                ' ones fill on their next read. The getter returns the same instance, so bound
                ' views keep the collection they hold and see the Clear and Add notifications. If
                ' the new site is Nothing, each cleared collection stays empty.
                If _doorTZAssignments.Count > 0 Then
                    _doorTZAssignments.Clear()
                    _doorTZAssignments = Me.DoorTZAssignments
                End If
            End If
            If _auxOutputTZAssignments IsNot Nothing Then
                If _auxOutputTZAssignments.Count > 0 Then
                    _auxOutputTZAssignments.Clear()
                    _auxOutputTZAssignments = Me.AuxOutputTZAssignments
                End If
            End If
            If _inputTZAssignments IsNot Nothing Then
                If _inputTZAssignments.Count > 0 Then
                    _inputTZAssignments.Clear()
                    _inputTZAssignments = Me.InputTZAssignments
                End If
            End If
            If _readerTZAssignments IsNot Nothing Then
                If _readerTZAssignments.Count > 0 Then
                    _readerTZAssignments.Clear()
                    _readerTZAssignments = Me.ReaderTZAssignments
                End If
            End If
            If _IOCBInputTZAssignments IsNot Nothing Then
                If _IOCBInputTZAssignments.Count > 0 Then
                    _IOCBInputTZAssignments.Clear()
                    _IOCBInputTZAssignments = Me.IOCBInputTZAssignments
                End If
            End If
            If _IOCBOutputTZAssignments IsNot Nothing Then
                If _IOCBOutputTZAssignments.Count > 0 Then
                    _IOCBOutputTZAssignments.Clear()
                    _IOCBOutputTZAssignments = Me.IOCBOutputTZAssignments
                End If
            End If
            ' Floors only fills when _site is set, so after assigning Nothing this list stays
            ' empty like the others.
            If _floors IsNot Nothing Then
                If _floors.Count > 0 Then
                    _floors.Clear()
                    _floors = Me.Floors
                End If
            End If
            If _ePlexDoorTZAssignments IsNot Nothing Then
                If _ePlexDoorTZAssignments.Count > 0 Then
                    _ePlexDoorTZAssignments.Clear()
                    _ePlexDoorTZAssignments = Me.EPlexDoorTZAssignments
                End If
            End If
            ' Notifications go out only after every list has been refilled, and all nine names are
            ' raised whether or not a given list changed, prompting bindings to re-read each
            ' getter.
            Me.RaisePropertyChangedEvent(Me, SitePropertyChanged)
            Me.RaisePropertyChangedEvent(Me, DoorTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, AuxOutputTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, InputTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, ReaderTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, IOCBInputTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, IOCBOutputTZAssignmentsPropertyChanged)
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("EPlexDoorTZAssignments"))
            Me.RaisePropertyChangedEvent(Me, New System.ComponentModel.PropertyChangedEventArgs("Floors"))
        End Set
    End Property

    Public Overrides Function Validate(propertyName As String) As Boolean

    End Function

    ''' <summary>
    ''' Only the site's own objects are refreshed: ACU children, banks and door groups, each passed
    ''' keepChanges. The lists in this class are neither cleared nor re-announced here, so they keep
    ''' the devices gathered earlier until Site is assigned again.
    ''' </summary>
    Public Sub Refresh(keepChanges As Boolean)
        'refresh  Doors in site
        If Not Site Is Nothing Then
            'acu doors
            If Not Site.Panels Is Nothing Then
                ' As in the getters, only ACU panels are refreshed; other panel types are skipped.
                For Each acu In (From p In Site.Panels Where TypeOf p Is ACU Select CType(p, ACU))
                    acu.RefreshChildren(keepChanges)
                Next
            End If
            'eCU
            If Not Site.Banks Is Nothing Then Site.Banks.Refresh(keepChanges)
            'epleDoors
            If Not Site.DoorGroups Is Nothing Then Site.DoorGroups.Refresh(keepChanges, Nothing)
        End If
    End Sub
End Class
