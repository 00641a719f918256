' View models for dialogs that pick a bank for a new panel, pick a bank to move a panel to, set
' floors for a new Kone bank, or choose a map and a linked placement. Both bank lists use the same
' filter, so a bank only receives panels of the kind it already holds (reader or non-reader),
' while an empty bank accepts either. Each constructor fills the option lists, and the dialog then
' writes the chosen values back through the properties.
Imports System.Collections.ObjectModel

Class BankSelectionViewModel
    Inherits DialogViewModel

    Dim _bank As Bank
    Dim _panelType As Enums.PanelType
    Dim _numberOfFloors As Integer

    Public Property BankOptions As List(Of ListItem)

    Public Property BankChoice As Bank
        Get
            Return _bank
        End Get
        Set(value As Bank)
            _bank = value
        End Set
    End Property

    Public ReadOnly Property PanelType As Enums.PanelType

        Get
            Return _panelType
        End Get
    End Property

    Public Property NumberOfFloors As Integer
        Get
            Return _numberOfFloors
        End Get
        Set(value As Integer)
            _numberOfFloors = value
        End Set
    End Property

    Public Sub New(bankOptions As ObservableCollection(Of Bank), type As Enums.PanelType)
        Me.BankOptions = New List(Of ListItem)

        'Only add a create new bank option if this user has permission to create new banks
        If CType(Threading.Thread.CurrentPrincipal, ValvivioPrincipal).IsInRole("Add-Banks") Then
            ' This item carries Nothing as its value and is placed ahead of the existing banks as
            ' the create-new choice.
            Me.BankOptions.Add(New ListItem(Nothing, "CreateNewBank", ""))
        End If

        'Add other existing banks
        For Each ba In bankOptions.Where(Function(x)
                                             ' A bank qualifies if it is empty or already holds a
                                             ' panel of the same kind; for example, for a Reader a
                                             ' bank with only KDC400 panels is skipped, while a
                                             ' bank containing any Reader panel is kept.
                                             Return x.ECUs.Count = 0 OrElse ((type = Enums.PanelType.Reader) AndAlso (x.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.Reader) IsNot Nothing)) OrElse ((type <> Enums.PanelType.Reader) AndAlso (x.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.Reader) IsNot Nothing))
                                         End Function)
            Me.BankOptions.Add(New ListItem(ba, "", ba.Name.Clone))
        Next

        _panelType = type

        ' The listed panel types default to 40 floors and every other type to 16; the value stays
        ' editable through NumberOfFloors.
        Select Case _panelType
            Case Enums.PanelType.ACM96, Enums.PanelType.KDC400, Enums.PanelType.KDC210, Enums.PanelType.KDC410, Enums.PanelType.Kone, Enums.PanelType.OtisCOP, Enums.PanelType.EliteCOP, Enums.PanelType.CompassCOP, Enums.PanelType.KoneCOP, Enums.PanelType.EliteReader
                _numberOfFloors = 40
            Case Else
                _numberOfFloors = 16
        End Select
    End Sub
End Class

Class ChangeBankSelectionViewModel
    Inherits DialogViewModel

    Dim _bank As Bank

    Public Property BankOptions As List(Of ListItem)

    Public Property BankChoice As Bank
        Get
            Return _bank
        End Get
        Set(value As Bank)
            _bank = value
        End Set
    End Property

    ''' <summary>
    ''' Banks come from the panel's parent, so ecuBeingSwitched.Parent must be a Site or DirectCast
    ''' throws InvalidCastException.
    ''' </summary>
    Public Sub New(ecuBeingSwitched As ECU)
        BankOptions = New List(Of ListItem)

        'Add other existing banks
        For Each ba In DirectCast(ecuBeingSwitched.Parent, Site).Banks.Where(Function(x)
                                                             ' This is the same reader/non-reader filter as in
                                                             ' BankSelectionViewModel, keyed on the switched
                                                             ' panel's own type.
                                                             Return x.ECUs.Count = 0 OrElse ((ecuBeingSwitched.PanelType = Enums.PanelType.Reader) AndAlso (x.ECUs.FirstOrDefault(Function(e) e.PanelType = Enums.PanelType.Reader) IsNot Nothing)) OrElse ((ecuBeingSwitched.PanelType <> Enums.PanelType.Reader) AndAlso (x.ECUs.FirstOrDefault(Function(e) e.PanelType <> Enums.PanelType.Reader) IsNot Nothing))
                                                         End Function)
            ' The panel's current bank is excluded by reference, so it is never offered as a
            ' destination.
            If ba IsNot ecuBeingSwitched.Bank Then
                BankOptions.Add(New ListItem(ba.Clone, "", ba.Name.Clone))
            End If
        Next
    End Sub
End Class

Class NewKoneBankViewModel
    Inherits DialogViewModel

    ''' <summary>
    ''' Defaults to 16 floors, matching the fallback in BankSelectionViewModel.
    ''' </summary>
    Public Property NumberOfFloors As Integer = 16
End Class

Class MapSelectionViewModel
    Inherits DialogViewModel

    Dim _map As Map
    Dim _placement As LinkedMapPlacement

    Public Property MapOptions As ObservableCollection(Of Map)
    Public Property PlacementOptions As List(Of EnumListItem)

    Public Property MapChoice As Map
        Get
            Return _map
        End Get
        Set(value As Map)
            _map = value
        End Set
    End Property

    ''' <summary>
    ''' This stays at the enum's zero value until set, since the constructor only fills the options.
    ''' </summary>
    Public Property LinkedMapPlacementChoice As LinkedMapPlacement
        Get
            Return _placement
        End Get
        Set(value As LinkedMapPlacement)
            _placement = value
        End Set
    End Property

    Public Sub New(mapkOptions As ObservableCollection(Of Map), aboveMapAlreadyUsed As Boolean)
        MapOptions = mapkOptions
        ' Preselects the first map; an empty mapkOptions makes this indexer throw
        ' ArgumentOutOfRangeException.
        MapChoice = MapOptions(0)

        PlacementOptions = New List(Of EnumListItem)
        For Each o In [Enum].GetValues(GetType(LinkedMapPlacement))
            'Prevent use of LinkedMapPlacement.Above if it has already been used
            If o <> LinkedMapPlacement.Above Or Not aboveMapAlreadyUsed Then
                PlacementOptions.Add(New EnumListItem(o, "", ""))
            End If
        Next
    End Sub
End Class
