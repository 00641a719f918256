Imports System.Data.Common
Imports Valvivio.Enums

Namespace DAL
''' <summary>
''' Links between sites and card templates (SiteCardTemplates), cached in the shared dataset. A
''' template with no site linked is open to every site.
''' </summary>
Friend Class JoinSiteCardTemplates

    Private Shared tableName As String = "SiteCardTemplates"
    Private Shared table As DataTable
    Private Shared theAdapter As DbDataAdapter = CreateDataAdapter()

    ''' <summary>Raised with the two IDs of a link the server no longer returns.</summary>
    Public Shared Event SiteCardTemplateRemoved(ByVal siteID As Guid, ByVal cardTemplateID As Guid)
    ''' <summary>Raised with the two IDs of a link that arrived from the server or was saved here.</summary>
    Public Shared Event SiteCardTemplateAdded(ByVal siteID As Guid, ByVal cardTemplateID As Guid)

    Shared Sub New()
        table = CreateTableAndFillSchema(tableName)
        AddHandler table.RowChanged, AddressOf Row_Changed
    End Sub

    Private Shared Function CreateDataAdapter() As DbDataAdapter
        Dim da As DbDataAdapter = GetNewDataAdapter()
        Dim selectCommand As DbCommand = GetNewCommand()
        selectCommand.CommandText = "SELECT * FROM [SiteCardTemplates] WHERE (@Site_ID IS NULL OR Site_ID = @Site_ID) AND (@CardTemplate_ID IS NULL OR CardTemplate_ID = @CardTemplate_ID)"
        selectCommand.Connection = GetNewConnection()
        selectCommand.Parameters.Add(CreateParameter("@Site_ID", DbDataType.UniqueIdentifier, 16, "Site_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        selectCommand.Parameters.Add(CreateParameter("@CardTemplate_ID", DbDataType.UniqueIdentifier, 16, "CardTemplate_ID", DataRowVersion.Current, True, ParameterDirection.Input))
        da.SelectCommand = selectCommand
        Return da
    End Function

    Private Shared Sub Row_Changed(ByVal sender As Object, ByVal e As DataRowChangeEventArgs)
        If e.Action = DataRowAction.Add AndAlso e.Row.RowState = DataRowState.Unchanged Then RaiseEvent SiteCardTemplateAdded(CType(e.Row("Site_ID"), Guid), CType(e.Row("CardTemplate_ID"), Guid))
    End Sub

    ''' <summary>
    ''' Reads the links of one Site_ID or one CardTemplate_ID (Nothing leaves a side open) and merges them into the
    ''' shared table; links the server no longer has are dropped and reported. keepChanges keeps local edits.
    ''' </summary>
    Public Shared Sub Populate(ByVal siteID As Guid?, ByVal cardTemplateID As Guid?, Optional ByVal keepChanges As Boolean = False)
        If Not DatabaseState.CanConnect Then Exit Sub
        If table.Columns.Count = 0 AndAlso Not FillSchema(table) Then Exit Sub
        Dim fetched As DataTable = table.Clone
        SyncLock theAdapter.SelectCommand
            theAdapter.SelectCommand.Parameters("@Site_ID").Value = If(siteID.HasValue AndAlso siteID.Value <> Guid.Empty, CObj(siteID.Value), DBNull.Value)
            theAdapter.SelectCommand.Parameters("@CardTemplate_ID").Value = If(cardTemplateID.HasValue AndAlso cardTemplateID.Value <> Guid.Empty, CObj(cardTemplateID.Value), DBNull.Value)
            If Not OpenConnection(theAdapter.SelectCommand.Connection) Then Exit Sub
            Try
                theAdapter.Fill(fetched)
            Finally
                theAdapter.SelectCommand.Connection.Close()
            End Try
        End SyncLock
        SyncLock table
            For Each row As DataRow In (From r As DataRow In table.Rows
                                        Where r.RowState = DataRowState.Unchanged AndAlso
                                              (Not siteID.HasValue OrElse siteID.Value = Guid.Empty OrElse Equals(r("Site_ID"), siteID.Value)) AndAlso
                                              (Not cardTemplateID.HasValue OrElse cardTemplateID.Value = Guid.Empty OrElse Equals(r("CardTemplate_ID"), cardTemplateID.Value))).ToArray
                If Not fetched.AsEnumerable.Any(Function(f) Equals(f("Site_ID"), row("Site_ID")) AndAlso Equals(f("CardTemplate_ID"), row("CardTemplate_ID"))) Then
                    RaiseEvent SiteCardTemplateRemoved(CType(row("Site_ID"), Guid), CType(row("CardTemplate_ID"), Guid))
                    table.Rows.Remove(row)
                End If
            Next
            table.Merge(fetched, keepChanges, MissingSchemaAction.Ignore)
        End SyncLock
    End Sub

    ''' <summary>The sites the template is linked to.</summary>
    Public Shared Function GetCardTemplateSites(ByVal template As Global.Valvivio.CardTemplate) As IEnumerable(Of Global.Valvivio.Site)
        Populate(Nothing, template.ID, False)
        Dim siteIDs As New HashSet(Of Object)(From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("CardTemplate_ID"), template.ID) Select row("Site_ID"))
        Return (From site In Global.Valvivio.ApplicationSettings.Sites Where siteIDs.Contains(site.ID)).ToList
    End Function

    ''' <summary>True when no cached link ties the template to a site.</summary>
    Public Shared Function IsGloballyAccessible(ByVal templateID As Guid) As Boolean
        Return Not (From row As DataRow In table.Rows Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("CardTemplate_ID"), templateID)).Any
    End Function

    ''' <summary>True when the server holds no link tying the template to a site.</summary>
    Public Shared Function IsGloballyAccessibleDB(ByVal templateID As Guid) As Boolean
        If Not DatabaseState.CanConnect Then Return IsGloballyAccessible(templateID)
        Using conn As DbConnection = GetNewConnection()
            Using comm As DbCommand = GetNewCommand("SELECT COUNT(*) FROM SiteCardTemplates WHERE CardTemplate_ID = @CardTemplate_ID", conn)
                comm.Parameters.Add(CreateParameterWithValue("@CardTemplate_ID", DbDataType.UniqueIdentifier, templateID))
                If Not OpenConnection(conn) Then Return IsGloballyAccessible(templateID)
                Return CInt(comm.ExecuteScalar) = 0
            End Using
        End Using
    End Function

    Public Shared Function Create(ByVal siteID As Guid, ByVal cardTemplateID As Guid) As DataRow
        Return CreateRow(tableName, "Site_ID", siteID, "CardTemplate_ID", cardTemplateID)
    End Function

    Public Shared Function Find(ByVal siteID As Guid, ByVal cardTemplateID As Guid) As DataRow
        Return (From row As DataRow In table.Rows
                Where row.RowState <> DataRowState.Deleted AndAlso Equals(row("Site_ID"), siteID) AndAlso Equals(row("CardTemplate_ID"), cardTemplateID)).FirstOrDefault
    End Function

    Public Shared Sub Add(ByVal row As DataRow)
        AddRow(row, tableName)
    End Sub

    Public Shared Sub Delete(ByVal row As DataRow)
        DeleteRow(row)
    End Sub

    Public Shared Sub Save(ByVal rows As DataRow(), ByVal transaction As DbTransaction)
        SyncLock theAdapter
            BuildWriteCommands(theAdapter, transaction)
            Common.Save(rows, theAdapter, transaction)
        End SyncLock
    End Sub

    Public Shared Sub AcceptChanges(ByVal rows As DataRow())
        Common.AcceptChanges(rows)
    End Sub

    ''' <summary>Tells the other lists about links saved here.</summary>
    Public Shared Sub RaiseEventsForRowsAdded(ByVal rows As DataRow())
        For Each row As DataRow In rows
            If row.RowState <> DataRowState.Deleted AndAlso row.RowState <> DataRowState.Detached Then RaiseEvent SiteCardTemplateAdded(CType(row("Site_ID"), Guid), CType(row("CardTemplate_ID"), Guid))
        Next
    End Sub

End Class
End Namespace
