' Report that, as each detail row binds, fills its nested door table with only the people rows
' whose Door_ID matches that row.
Partial Public Class EPlexDoorAccess
    Inherits Telerik.Reporting.Report

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    Private Sub detail_ItemDataBinding(sender As Object, e As EventArgs) Handles detail.ItemDataBinding
        Dim processingSender = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If processingSender Is Nothing Then Return
        ' Assign the DataTable to the DataSource.
        Dim DoorID As System.Guid = CType(processingSender.DataObject.RawData.Row("Door_ID"), Guid)
        If PeopleDT IsNot Nothing Then
            ' The Guid is quoted as text in the filter expression; when PeopleDT is Nothing the
            ' table keeps whatever source it already had.
            DoorDetailsTable.DataSource = PeopleDT.Select(String.Format("Door_ID = '{0}'", DoorID), Nothing)
        End If
    End Sub
End Class
