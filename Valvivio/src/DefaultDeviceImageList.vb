''' <summary>
''' Starts from the items DAL.DefaultDeviceImage.GetDefaultDeviceImages returns and stays in step
''' with that table: rows added there become new items, and Refresh repopulates the table before
''' each item reloads.
''' </summary>
Public Class DefaultDeviceImageList
    Inherits HelperClasses.MTObservableCollection(Of DefaultDeviceImage)

    Protected Friend Sub New()
        MyBase.new(DAL.DefaultDeviceImage.GetDefaultDeviceImages)

        AddHandler DAL.DefaultDeviceImage.RowChanged, AddressOf DefaultImageChanged
    End Sub

    Public Shadows Sub Refresh()
        DAL.DefaultDeviceImage.Populate() 'refresh the ddi table...we only need to do this once
        For Each ddi In Items
            ddi.Refresh()
        Next
    End Sub

    Private Sub DefaultImageChanged(sender As Object, e As DataRowChangeEventArgs)
        ' Changed or deleted rows are ignored; only additions grow the list.
        If e.Action = DataRowAction.Add Then Add(New DefaultDeviceImage(e.Row))
    End Sub

End Class
