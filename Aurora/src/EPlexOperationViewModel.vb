''' <summary>
''' The wireless operations widget: the operations of the chosen gateway (EPlexOperationList), and
''' the door chosen among its doors.
''' </summary>
Friend Class EPlexOperationViewModel
    Inherits StatusViewModel
    Public Property Title

    Property SelectedGateway As Gateway
        Get
            Return _selectedGateway
        End Get
        Set(value As Gateway)
            _selectedGateway = value
            _selectedEPlexDoor = Nothing
            If Operations IsNot Nothing Then Operations.Dispose()
            Operations = If(value Is Nothing, Nothing, New EPlexOperationList(value))
            OnPropertyChanged("SelectedGateway")
            OnPropertyChanged("SelectedEPlexDoor")
            OnPropertyChanged("Operations")
        End Set
    End Property
    Private _selectedGateway As Gateway

    Property SelectedEPlexDoor As EPlexDoor
        Get
            Return _selectedEPlexDoor
        End Get
        Set(value As EPlexDoor)
            _selectedEPlexDoor = value
            OnPropertyChanged("SelectedEPlexDoor")
        End Set
    End Property
    Private _selectedEPlexDoor As EPlexDoor

    Public Property Operations As EPlexOperationList

    Public Sub RefreshOperations()
        If Operations IsNot Nothing Then Operations.Refresh()
    End Sub

    Public Sub DeleteOperations()
        If Operations IsNot Nothing Then Operations.Delete()
    End Sub

    Public Overrides Sub Dispose()
        If Operations IsNot Nothing Then Operations.Dispose()
    End Sub

End Class
