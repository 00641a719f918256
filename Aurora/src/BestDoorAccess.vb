' As each detail row binds, this Telerik report fills the nested DoorDetailsTable with the
' PeopleDataTable rows whose BestDoor_ID matches that row's ID.
Partial Public Class BestDoorAccess
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Property PeopleDataTable As DataTable

    Private Sub detail_ItemDataBinding(sender As Object, e As EventArgs) Handles detail.ItemDataBinding
        Dim selectedElement As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If (selectedElement Is Nothing) Then Return
        Dim detailBand_ID As Guid = CType(selectedElement.DataObject.RawData.Row("ID"), Guid)
        ' If PeopleDataTable is unset, DoorDetailsTable keeps whatever DataSource it already had;
        ' otherwise the Guid goes into the filter as a quoted string.
        If (PeopleDataTable IsNot Nothing) Then DoorDetailsTable.DataSource = PeopleDataTable.Select($"BestDoor_ID = '{detailBand_ID}'", Nothing)
    End Sub
End Class
