''' <summary>
''' Keeps DeviceStatusImage items built from the DAL device-status-image table; rows added there
''' become new items, Item looks entries up by their Status, and Refresh repopulates the table once
''' before each item reloads its photo.
''' </summary>
Public Class DeviceStatusImageList
    Inherits HelperClasses.MTObservableCollection(Of DeviceStatusImage)

    Protected Friend Sub New()
        MyBase.new(DAL.DeviceStatusImage.GetDeviceStatusImages)

        AddHandler DAL.DeviceStatusImage.RowChanged, AddressOf DeviceStatusImageChanged
    End Sub

    Public Shadows Property Item(ByVal status As Enums.DeviceStatusImages) As DeviceStatusImage
        Get
            ' Returns the first item with this status, so any duplicates after it are never
            ' reached.
            Dim ss = (From dsi In Items Where dsi.Status = status).ToList
            If ss.Count = 0 Then
                Throw New ArgumentOutOfRangeException
            Else
                Return ss.Item(0)
            End If
        End Get
        Set(value As DeviceStatusImage)
            Dim handled As Boolean = False
            For index = 0 To Items.Count - 1
                If Items.Item(index).Status = status Then
                    ' Replaces only the first match; if none exists the list is left unchanged and
                    ' an ArgumentOutOfRangeException follows.
                    SetItem(index, value)
                    handled = True
                    Exit For
                End If
            Next
            If Not handled Then Throw New ArgumentOutOfRangeException
        End Set
    End Property

    Public Shadows Sub Refresh()
        DAL.DeviceStatusImage.Populate() 'refresh the dsi table...we only need to do this once
        For Each dsi In Items
            dsi.Refresh()
        Next
    End Sub

    Private Sub DeviceStatusImageChanged(sender As Object, e As DataRowChangeEventArgs)
        'if there is no device status image for this index, create one
        If e.Action = DataRowAction.Add Then Add(New DeviceStatusImage(e.Row))
    End Sub
End Class
