Imports System.ComponentModel
Imports System.Windows.Forms
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Telerik.Reporting.Processing

Partial Public Class DeletedPeople
    Inherits Telerik.Reporting.Report
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub PersonDetailSection_ItemDataBinding(ByVal sender As Object, ByVal e As System.EventArgs) Handles PersonDetailSection.ItemDataBinding

        'This data binding sets the filter expression for the credentials table
        'dependent on the id of the displayed person

        Dim section = TryCast(sender, Telerik.Reporting.Processing.DetailSection)

        If section IsNot Nothing Then

            If Credentials Is Nothing Then Return   'Exit if no data to read from
            ' RawData must be a DataRowView with a non-null PersonID, or the Guid conversion
            ' throws.
            Dim detailSectionPersonId As Guid = section.DataObject.RawData.Row("PersonID")

            ' This runs for every person, so the source is replaced each time and each table shows
            ' only that person's credentials.
            CredentialTable.DataSource = Credentials.Select(String.Format("PersonID = '{0}'", detailSectionPersonId), Nothing)

        End If
    End Sub

    Public Property Credentials As DataTable
End Class
