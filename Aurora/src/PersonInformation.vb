' Assigns each person's own rows from three caller-set tables to the nested optional-field,
' credential and group tables as each detail row binds, so set those properties before the report
' renders.
Imports Telerik.Reporting
Imports Telerik.Reporting.Drawing
Imports Telerik.Reporting.Processing
Partial Public Class PersonInformation
    Public Property OptionalFields As DataTable
    Public Property Credentials As DataTable
    Public Property CredentialGroups As DataTable

    Public Sub New()
        ' The Me.InitializeComponent call is required for Telerik Reporting.
        InitializeComponent()
    End Sub

    Private Sub PersonDetails_ItemDataBinding(sender As Object, e As EventArgs) Handles PersonDetails.ItemDataBinding
        Dim detail As Telerik.Reporting.Processing.DetailSection = TryCast(sender, Telerik.Reporting.Processing.DetailSection)
        If detail Is Nothing Then
            Return
        End If
        ' The bound row must carry a PersonID column holding a Guid, or this cast throws.
        Dim personID As Guid = CType(detail.DataObject.RawData.Row("PersonID"), Guid)

        If OptionalFields IsNot Nothing Then
            ' The Guid is quoted inside the DataTable filter expression, and passing Nothing as
            ' the sort keeps the rows in table order.
            OptionalFieldTable.DataSource = OptionalFields.[Select](String.Format("PersonID = '{0}'", personID), Nothing)
        End If

        If Credentials IsNot Nothing Then
            CredentialTable.DataSource = Credentials.[Select](String.Format("PersonID = '{0}'", personID), Nothing)

            ' The group table is only touched when Credentials is set, so otherwise it keeps its
            ' previous visibility and data.
            If CredentialGroups Is Nothing Then
                GroupTable.Visible = False
            Else
                GroupTable.Visible = True
                GroupTable.DataSource = CredentialGroups.[Select](String.Format("PersonID = '{0}'", personID), Nothing)
            End If

        End If
    End Sub

End Class
